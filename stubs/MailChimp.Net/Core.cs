// Stands in for the MailChimp.Net client library (mailing platform): requests, responses, enums and the error type.
using System;
using System.Collections.Generic;
using MailChimp.Net.Models;

namespace MailChimp.Net.Core
{
    public enum CampaignStatus { Save = 1, Paused = 2, Schedule = 4, Sending = 8, Sent = 16 }
    public enum CampaignType { Regular = 1 }
    public enum EmailAction { None = 0, Open = 1, Click = 2, Bounce = 3 }

    /// <summary>A refusal of the platform: the message carries a "Detail:" line, then an "Errors:" line.</summary>
    public class MailChimpException : Exception
    {
        public MailChimpException(int status, string detail)
            : base("Status: " + status + Environment.NewLine + "Detail: " + detail + Environment.NewLine + "Errors: ") { }
    }

    public class BaseRequest { }

    public class QueryableBaseRequest : BaseRequest
    {
        public int Limit { get; set; }
        public int Offset { get; set; }
    }

    public class MemberRequest : QueryableBaseRequest
    {
        public Status? Status { get; set; }
    }

    public class ListRequest : QueryableBaseRequest { }
    public class ListSegmentRequest : QueryableBaseRequest { }
    public class MergeFieldRequest : QueryableBaseRequest { }
    public class CampaignRequest : QueryableBaseRequest { }
    public class TemplateRequest : QueryableBaseRequest { }
    public class InterestCategoryRequest : QueryableBaseRequest { }

    public class Segment
    {
        public string Name { get; set; }
        public IEnumerable<string> EmailAddresses { get; set; }
    }

    public class CampaignScheduleRequest
    {
        /// <summary>UTC, "yyyy-MM-dd HH:mm:ss".</summary>
        public string ScheduleTime { get; set; }
    }

    public class EmailResponse
    {
        public IEnumerable<EmailActivity> EmailActivities { get; set; }
    }

    public class ReplicateResponse
    {
        public string Id { get; set; }
    }
}
