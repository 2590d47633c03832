// Stands in for the MailChimp.Net client library (mailing platform): the model classes CyriZo reads and writes.
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace MailChimp.Net.Models
{
    public enum Status { NotSet = 0, Subscribed = 1, Unsubscribed = 2, Cleaned = 3, Pending = 4, Transactional = 5, Archived = 6 }

    public enum TemplateType { User, Base, Gallery }

    public class Member
    {
        public Member()
        {
            MergeFields = new Dictionary<string, object>();
            Tags = new List<MemberTag>();
            Interests = new Dictionary<string, bool>();
            Status = Status.NotSet;
            StatusIfNew = Status.Pending;
        }
        public string Id { get; set; }
        public string EmailAddress { get; set; }
        public string ListId { get; set; }
        public string EmailClient { get; set; }
        public string EmailType { get; set; }
        public string UnsubscribeReason { get; set; }
        public int MemberRating { get; set; }
        public int TagsCount { get; set; }
        public int WebId { get; set; }
        public Status Status { get; set; }
        public Status StatusIfNew { get; set; }
        public Dictionary<string, object> MergeFields { get; set; }
        public Dictionary<string, bool> Interests { get; set; }
        public List<MemberTag> Tags { get; set; }
    }

    public class MemberTag
    {
        public int Id { get; set; }
        public string Name { get; set; }
    }

    public class Tags
    {
        public Tags() { MemberTags = new List<Tag>(); }
        public List<Tag> MemberTags { get; set; }
    }

    public class Tag
    {
        public string Name { get; set; }
        public string Status { get; set; }
    }

    public class ListSegment
    {
        public int Id { get; set; }
        public string Name { get; set; }
    }

    public class List
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string PermissionReminder { get; set; }
        public Contact Contact { get; set; }
        public CampaignDefaults CampaignDefaults { get; set; }
    }

    /// <summary>Kept as given: the fields are whatever the store holds.</summary>
    public class Contact
    {
        /// <summary>
        /// The library's Contact has typed properties such as Company, Address1 and City. This stub
        /// has none, so its fields only round-trip through Json.NET extension data and cannot be
        /// read in code.
        /// </summary>
        [JsonExtensionData] private IDictionary<string, JToken> _fields = new Dictionary<string, JToken>();
    }

    /// <summary>Kept as given: the fields are whatever the store holds.</summary>
    public class CampaignDefaults
    {
        /// <summary>
        /// The library's CampaignDefaults has typed properties such as FromName, FromEmail, Subject
        /// and Language. This stub exposes none of them and only carries the JSON through.
        /// </summary>
        [JsonExtensionData] private IDictionary<string, JToken> _fields = new Dictionary<string, JToken>();
    }

    public class MergeField
    {
        public int MergeId { get; set; }
        public string Tag { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public bool Required { get; set; }
        public int DisplayOrder { get; set; }
    }

    public class Campaign
    {
        public string Id { get; set; }
        public Core.CampaignType Type { get; set; }
        public string Status { get; set; }
        public DateTime CreateTime { get; set; }
        public DateTime? SendTime { get; set; }
        public string ArchiveUrl { get; set; }
        public string LongArchiveUrl { get; set; }
        public Setting Settings { get; set; }
        public Recipient Recipients { get; set; }
        public ReportSummary ReportSummary { get; set; }
    }

    public class Setting
    {
        public string Title { get; set; }
        public string FromName { get; set; }
        public string ReplyTo { get; set; }
        public string SubjectLine { get; set; }
        public string PreviewText { get; set; }
        public int TemplateId { get; set; }
    }

    public class Recipient
    {
        public string ListId { get; set; }
        public string ListName { get; set; }
        public bool ListIsActive { get; set; }
        public int RecipientCount { get; set; }
        public string SegmentText { get; set; }
        public SegmentOptions SegmentOptions { get; set; }
    }

    public class SegmentOptions
    {
        public int SavedSegmentId { get; set; }
    }

    public class ReportSummary
    {
        public int Opens { get; set; }
        public int Clicks { get; set; }
        public double OpenRate { get; set; }
        public double ClickRate { get; set; }
    }

    public class Template
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public TemplateType Type { get; set; }
        public string Thumbnail { get; set; }
        public bool Active { get; set; }
        public string Category { get; set; }
        public string CreatedBy { get; set; }
        public string DateCreated { get; set; }
        public string FolderId { get; set; }
        public string ShareUrl { get; set; }
        public bool Responsive { get; set; }
    }

    public class Report
    {
        public int EmailsSent { get; set; }
        public Bounces Bounces { get; set; }
        public Opens Opens { get; set; }
        public Clicks Clicks { get; set; }
    }

    public class Bounces
    {
        public int HardBounces { get; set; }
        public int SoftBounces { get; set; }
        public int SyntaxErrors { get; set; }
    }

    public class Opens
    {
        public int OpensTotal { get; set; }
        public int UniqueOpens { get; set; }
    }

    public class Clicks
    {
        public int ClicksTotal { get; set; }
        public int UniqueClicks { get; set; }
    }

    public class EmailActivity
    {
        public string EmailAddress { get; set; }
        public IEnumerable<MemberActivity> Activity { get; set; }
    }

    public class MemberActivity
    {
        public Core.EmailAction? Action { get; set; }
    }

    public class InterestCategory
    {
        public string Id { get; set; }
        public string Title { get; set; }
    }

    public class Interest
    {
        public string Id { get; set; }
        public string Name { get; set; }
    }
}
