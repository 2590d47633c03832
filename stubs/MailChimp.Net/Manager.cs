// Stands in for the MailChimp.Net client library (mailing platform): the manager, its interfaces and the work each call
// does on the local store (see Store.cs).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using MailChimp.Net.Core;
using MailChimp.Net.Interfaces;
using MailChimp.Net.Models;

namespace MailChimp.Net.Interfaces
{
    public interface IMemberLogic
    {
        Task<int> GetTotalItems(string listId, Status? status);
        Task<IEnumerable<Member>> GetAllAsync(string listId, MemberRequest request = null);
        Task<Member> GetAsync(string listId, string emailAddressOrHash, BaseRequest request = null);
        Task<bool> ExistsAsync(string listId, string emailAddressOrHash, BaseRequest request = null, bool falseIfUnsubscribed = true);
        Task<Member> AddOrUpdateAsync(string listId, Member member, object marketingPermissions = null);
        Task DeleteAsync(string listId, string emailAddressOrHash);
        Task PermanentDeleteAsync(string listId, string emailAddressOrHash);
        Task<IEnumerable<MemberTag>> GetTagsAsync(string listId, string emailAddressOrHash, BaseRequest request = null);
        Task AddTagsAsync(string listId, string emailAddressOrHash, Tags tags, BaseRequest request = null);
    }

    public interface IListLogic
    {
        Task<IEnumerable<List>> GetAllAsync(ListRequest request = null);
        Task<List> GetAsync(string listId);
        Task<List> AddOrUpdateAsync(List list);
    }

    public interface IMergeFieldLogic
    {
        Task<IEnumerable<MergeField>> GetAllAsync(string listId, MergeFieldRequest request = null);
        Task<MergeField> AddAsync(string listId, MergeField mergeField);
    }

    public interface IListSegmentLogic
    {
        Task<IEnumerable<ListSegment>> GetAllAsync(string listId, ListSegmentRequest request = null);
        Task<ListSegment> AddAsync(string listId, Segment segment);
        Task<IEnumerable<Member>> GetAllMembersAsync(string listId, string segmentId, QueryableBaseRequest request = null);
        Task<Member> AddMemberAsync(string listId, string segmentId, Member member);
        Task DeleteMemberAsync(string listId, string segmentId, string emailAddressOrHash);
    }

    public interface ICampaignLogic
    {
        Task<IEnumerable<Campaign>> GetAll(CampaignRequest request = null);
        Task<Campaign> GetAsync(string campaignId);
        Task<Campaign> AddAsync(Campaign campaign);
        Task<Campaign> UpdateAsync(string campaignId, Campaign campaign);
        Task DeleteAsync(string campaignId);
        Task SendAsync(string campaignId);
        Task<ReplicateResponse> ReplicateCampaignAsync(string campaignId);
        Task ScheduleAsync(string campaignId, CampaignScheduleRequest request);
        Task UnscheduleAsync(string campaignId, CampaignScheduleRequest request = null);
    }

    public interface ITemplateLogic
    {
        Task<IEnumerable<Template>> GetAllAsync(TemplateRequest request = null);
    }

    public interface IReportLogic
    {
        Task<Report> GetReportAsync(string campaignId, BaseRequest request = null);
        Task<EmailResponse> GetEmailActivitiesResponseAsync(string campaignId, QueryableBaseRequest request = null);
    }

    public interface IInterestCategoryLogic
    {
        Task<IEnumerable<InterestCategory>> GetAllAsync(string listId, InterestCategoryRequest request = null);
    }

    public interface IInterestLogic
    {
        Task<IEnumerable<Interest>> GetAllAsync(string listId, string interestCategoryId, QueryableBaseRequest request = null);
    }
}

namespace MailChimp.Net
{
    public class MailChimpManager
    {
        /// <summary>
        /// The library's manager sends each call over HTTPS to the Mailchimp API with this key. In
        /// this stub all nine properties share one Logic, whose calls run on the local store
        /// through Store.Call with the key.
        /// </summary>
        public MailChimpManager(string apiKey)
        {
            var l = new Logic(apiKey);
            Members = l; Lists = l; MergeFields = l; ListSegments = l; Campaigns = l; Templates = l; Reports = l;
            InterestCategories = l; Interests = l;
        }

        public IMemberLogic Members { get; }
        public IListLogic Lists { get; }
        public IMergeFieldLogic MergeFields { get; }
        public IListSegmentLogic ListSegments { get; }
        public ICampaignLogic Campaigns { get; }
        public ITemplateLogic Templates { get; }
        public IReportLogic Reports { get; }
        public IInterestCategoryLogic InterestCategories { get; }
        public IInterestLogic Interests { get; }
    }

    internal class Logic : IMemberLogic, IListLogic, IMergeFieldLogic, IListSegmentLogic, ICampaignLogic, ITemplateLogic,
        IReportLogic, IInterestCategoryLogic, IInterestLogic
    {
        readonly string key;
        public Logic(string apiKey) { key = apiKey; }

        Task<T> Read<T>(Func<Store, T> work) { return Store.Call(key, false, work); }
        Task<T> Write<T>(Func<Store, T> work) { return Store.Call(key, true, work); }

        static MailChimpException Bad(string detail) { return new MailChimpException(400, detail); }

        // ---- members ----

        public Task<int> GetTotalItems(string listId, Status? status)
        {
            return Read(s => s.Audience(listId).Members.Count(m => status == null || m.Status == status));
        }

        Task<IEnumerable<Member>> IMemberLogic.GetAllAsync(string listId, MemberRequest r)
        {
            return Read<IEnumerable<Member>>(s =>
            {
                var a = s.Audience(listId);
                return Store.Page(a.Members.Where(m => r?.Status == null || m.Status == r.Status), r).Select(a.Out).ToList();
            });
        }

        public Task<Member> GetAsync(string listId, string email, BaseRequest r = null)
        {
            return Read(s => { var a = s.Audience(listId); return a.Out(a.Get(email)); });
        }

        public Task<bool> ExistsAsync(string listId, string email, BaseRequest r = null, bool falseIfUnsubscribed = true)
        {
            return Read(s =>
            {
                var m = s.Audience(listId).Find(email);
                return m != null && !(falseIfUnsubscribed && m.Status == Status.Unsubscribed);
            });
        }

        public Task<Member> AddOrUpdateAsync(string listId, Member member, object marketingPermissions = null)
        {
            return Write(s =>
            {
                var a = s.Audience(listId);
                // Mailchimp also refuses a malformed address with a 400. This stub refuses only a
                // blank one, so any other text becomes a member.
                if (string.IsNullOrWhiteSpace(member.EmailAddress)) throw Bad("The resource submitted could not be validated: email_address");
                var unknown = member.MergeFields.Keys.Where(k => !a.MergeFields.Any(f => f.Tag == k)).ToList();
                if (unknown.Count > 0) throw Bad("Your merge fields were invalid: " + string.Join(", ", unknown));
                var m = a.Find(member.EmailAddress);
                if (m == null)
                {
                    m = new Member { EmailAddress = member.EmailAddress };
                    m.Status = member.Status != Status.NotSet ? member.Status : member.StatusIfNew;
                    a.Members.Add(m);
                }
                else if (member.Status != Status.NotSet)
                {
                    m.Status = member.Status;
                }
                m.StatusIfNew = member.StatusIfNew;
                foreach (var kv in member.MergeFields) m.MergeFields[kv.Key] = kv.Value;
                foreach (var kv in member.Interests) m.Interests[kv.Key] = kv.Value;
                foreach (var t in member.Tags) Tag(s, a, m.EmailAddress, t.Name, true);
                return a.Out(m);
            });
        }

        public Task DeleteAsync(string listId, string email)
        {
            return Write(s => { s.Audience(listId).Get(email).Status = Status.Archived; return true; });
        }

        public Task PermanentDeleteAsync(string listId, string email)
        {
            return Write(s =>
            {
                var a = s.Audience(listId);
                var m = a.Get(email);
                a.Members.Remove(m);
                foreach (var seg in a.Segments) seg.Members.Remove(m.EmailAddress.ToLowerInvariant());
                return true;
            });
        }

        public Task<IEnumerable<MemberTag>> GetTagsAsync(string listId, string email, BaseRequest r = null)
        {
            return Read<IEnumerable<MemberTag>>(s => { var a = s.Audience(listId); return a.Out(a.Get(email)).Tags; });
        }

        public Task AddTagsAsync(string listId, string email, Tags tags, BaseRequest r = null)
        {
            return Write(s =>
            {
                var a = s.Audience(listId);
                var m = a.Get(email);
                foreach (var t in tags.MemberTags) Tag(s, a, m.EmailAddress, t.Name, t.Status != "inactive");
                return true;
            });
        }

        /// <summary>A tag is a static segment of that name: "active" puts the member in it (made when missing), "inactive" takes it out.</summary>
        static void Tag(Store s, Audience a, string email, string name, bool active)
        {
            if (string.IsNullOrWhiteSpace(name)) throw Bad("The resource submitted could not be validated: tag name");
            string e = email.ToLowerInvariant();
            var seg = a.Segments.FirstOrDefault(x => x.Name == name);
            if (active)
            {
                if (seg == null) a.Segments.Add(seg = new StaticSegment { Id = s.NextSegmentId++, Name = name });
                if (!seg.Members.Contains(e)) seg.Members.Add(e);
            }
            else seg?.Members.Remove(e);
        }

        // ---- audiences ----

        public Task<IEnumerable<List>> GetAllAsync(ListRequest r = null)
        {
            return Read<IEnumerable<List>>(s => Store.Page(s.Lists, r).Select(ToList).ToList());
        }

        public Task<List> GetAsync(string listId)
        {
            return Read(s => ToList(s.Audience(listId)));
        }

        public Task<List> AddOrUpdateAsync(List list)
        {
            return Write(s =>
            {
                if (string.IsNullOrWhiteSpace(list.Name)) throw Bad("The resource submitted could not be validated: name");
                Audience a;
                if (string.IsNullOrEmpty(list.Id))
                {
                    a = new Audience { Id = Store.NewId() };
                    string[][] defaults = { new[] { "FNAME", "First Name", "text" }, new[] { "LNAME", "Last Name", "text" },
                        new[] { "ADDRESS", "Address", "address" }, new[] { "PHONE", "Phone Number", "phone" }, new[] { "BIRTHDAY", "Birthday", "birthday" } };
                    for (int i = 0; i < defaults.Length; i++)
                        a.MergeFields.Add(new MergeField { MergeId = i + 1, Tag = defaults[i][0], Name = defaults[i][1], Type = defaults[i][2], DisplayOrder = i + 2 });
                    s.Lists.Add(a);
                }
                else a = s.Audience(list.Id);
                a.Name = list.Name;
                a.PermissionReminder = list.PermissionReminder;
                a.Contact = list.Contact;
                a.CampaignDefaults = list.CampaignDefaults;
                return ToList(a);
            });
        }

        static List ToList(Audience a)
        {
            return Store.Copy(new List { Id = a.Id, Name = a.Name, PermissionReminder = a.PermissionReminder, Contact = a.Contact, CampaignDefaults = a.CampaignDefaults });
        }

        // ---- merge fields ----

        public Task<IEnumerable<MergeField>> GetAllAsync(string listId, MergeFieldRequest r = null)
        {
            return Read<IEnumerable<MergeField>>(s => Store.Copy(s.Audience(listId).MergeFields));
        }

        public Task<MergeField> AddAsync(string listId, MergeField f)
        {
            return Write(s =>
            {
                var a = s.Audience(listId);
                if (string.IsNullOrWhiteSpace(f.Tag) || string.IsNullOrWhiteSpace(f.Name)) throw Bad("The resource submitted could not be validated: tag, name");
                if (a.MergeFields.Any(x => x.Tag == f.Tag)) throw Bad("A Merge Field with the tag \"" + f.Tag + "\" already exists for this list.");
                var n = Store.Copy(f);
                n.MergeId = a.MergeFields.Select(x => x.MergeId).DefaultIfEmpty(0).Max() + 1;
                a.MergeFields.Add(n);
                return Store.Copy(n);
            });
        }

        // ---- segments ----

        public Task<IEnumerable<ListSegment>> GetAllAsync(string listId, ListSegmentRequest r = null)
        {
            return Read<IEnumerable<ListSegment>>(s => s.Audience(listId).Segments.Select(x => new ListSegment { Id = x.Id, Name = x.Name }).ToList());
        }

        public Task<ListSegment> AddAsync(string listId, Segment segment)
        {
            return Write(s =>
            {
                var a = s.Audience(listId);
                if (string.IsNullOrWhiteSpace(segment.Name)) throw Bad("The resource submitted could not be validated: name");
                var seg = new StaticSegment { Id = s.NextSegmentId++, Name = segment.Name };
                foreach (var e in segment.EmailAddresses ?? new string[0])
                {
                    var m = a.Find(e);
                    if (m != null && !seg.Members.Contains(m.EmailAddress.ToLowerInvariant())) seg.Members.Add(m.EmailAddress.ToLowerInvariant());
                }
                a.Segments.Add(seg);
                return new ListSegment { Id = seg.Id, Name = seg.Name };
            });
        }

        static StaticSegment Seg(Audience a, string segmentId)
        {
            int.TryParse(segmentId, out int id);
            var seg = a.Segments.FirstOrDefault(x => x.Id == id);
            if (seg == null) throw new MailChimpException(404, "The requested resource could not be found: segment " + segmentId);
            return seg;
        }

        public Task<IEnumerable<Member>> GetAllMembersAsync(string listId, string segmentId, QueryableBaseRequest r = null)
        {
            return Read<IEnumerable<Member>>(s =>
            {
                var a = s.Audience(listId);
                var seg = Seg(a, segmentId);
                return Store.Page(a.Members.Where(m => seg.Members.Contains(m.EmailAddress.ToLowerInvariant())), r).Select(a.Out).ToList();
            });
        }

        public Task<Member> AddMemberAsync(string listId, string segmentId, Member member)
        {
            return Write(s =>
            {
                var a = s.Audience(listId);
                var seg = Seg(a, segmentId);
                var m = a.Get(member.EmailAddress);
                if (!seg.Members.Contains(m.EmailAddress.ToLowerInvariant())) seg.Members.Add(m.EmailAddress.ToLowerInvariant());
                return a.Out(m);
            });
        }

        public Task DeleteMemberAsync(string listId, string segmentId, string email)
        {
            return Write(s =>
            {
                var a = s.Audience(listId);
                var m = a.Get(email);
                if (!Seg(a, segmentId).Members.Remove(m.EmailAddress.ToLowerInvariant()))
                    throw new MailChimpException(404, "The member is not in segment " + segmentId);
                return true;
            });
        }

        // ---- campaigns ----

        public Task<IEnumerable<Campaign>> GetAll(CampaignRequest r = null)
        {
            return Read<IEnumerable<Campaign>>(s => Store.Page(s.Campaigns, r).Select(s.Out).ToList());
        }

        Task<Campaign> ICampaignLogic.GetAsync(string campaignId)
        {
            return Read(s => s.Out(s.Campaign(campaignId)));
        }

        public Task<Campaign> AddAsync(Campaign campaign)
        {
            return Write(s =>
            {
                string listId = campaign.Recipients?.ListId;
                var a = s.Audience(listId);
                int seg = campaign.Recipients.SegmentOptions?.SavedSegmentId ?? 0;
                if (seg != 0 && !a.Segments.Any(x => x.Id == seg)) throw Bad("The segment " + seg + " does not exist in list " + listId);
                int tpl = campaign.Settings?.TemplateId ?? 0;
                if (tpl != 0 && !s.Templates.Any(t => t.Id == tpl)) throw Bad("The template " + tpl + " does not exist.");
                var c = Store.Copy(campaign);
                c.Id = Store.NewId();
                c.Status = "save";
                c.CreateTime = DateTime.Now;
                c.SendTime = null;
                c.ReportSummary = null;
                s.Campaigns.Add(new CampaignEntry { Campaign = c });
                return s.Out(s.Campaigns.Last());
            });
        }

        public Task<Campaign> UpdateAsync(string campaignId, Campaign campaign)
        {
            return Write(s =>
            {
                var e = s.Campaign(campaignId);
                if (e.Campaign.Status == "sent") throw Bad("This campaign has already been sent and cannot be changed.");
                // The Mailchimp API's campaign update also takes recipients. This stub copies only
                // Settings and ignores the rest of the campaign argument.
                e.Campaign.Settings = Store.Copy(campaign.Settings);
                return s.Out(e);
            });
        }

        Task ICampaignLogic.DeleteAsync(string campaignId)
        {
            return Write(s => s.Campaigns.Remove(s.Campaign(campaignId)));
        }

        public Task SendAsync(string campaignId)
        {
            return Write(s =>
            {
                // The real call has Mailchimp deliver the mail and refuses a campaign that fails
                // its send checklist. This stub only records the targeted addresses, each with an
                // empty activity list, after checking that the campaign is not already sent.
                var e = s.Campaign(campaignId);
                if (e.Campaign.Status == "sent") throw Bad("This campaign has already been sent.");
                var a = s.Audience(e.Campaign.Recipients?.ListId);
                e.SentTo = s.Targeted(a, e.Campaign.Recipients.SegmentOptions?.SavedSegmentId ?? 0);
                e.Activity = e.SentTo.Select(x => new EmailActivity { EmailAddress = x, Activity = new List<MemberActivity>() }).ToList();
                e.Campaign.Status = "sent";
                e.Campaign.SendTime = DateTime.Now;
                return true;
            });
        }

        public Task<ReplicateResponse> ReplicateCampaignAsync(string campaignId)
        {
            return Write(s =>
            {
                var c = Store.Copy(s.Campaign(campaignId).Campaign);
                c.Id = Store.NewId();
                c.Status = "save";
                c.CreateTime = DateTime.Now;
                c.SendTime = null;
                c.ReportSummary = null;
                s.Campaigns.Add(new CampaignEntry { Campaign = c });
                return new ReplicateResponse { Id = c.Id };
            });
        }

        public Task ScheduleAsync(string campaignId, CampaignScheduleRequest r)
        {
            return Write(s =>
            {
                var e = s.Campaign(campaignId);
                if (e.Campaign.Status == "sent") throw Bad("This campaign has already been sent.");
                // Mailchimp accepts only future times on the quarter hour. This stub takes any
                // time in this format and stores it as local time.
                var at = DateTime.ParseExact(r.ScheduleTime, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture,
                    DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal).ToLocalTime();
                e.Campaign.Status = "schedule";
                e.Campaign.SendTime = at;
                return true;
            });
        }

        public Task UnscheduleAsync(string campaignId, CampaignScheduleRequest r = null)
        {
            return Write(s =>
            {
                var e = s.Campaign(campaignId);
                if (e.Campaign.Status != "schedule") throw Bad("This campaign is not scheduled.");
                e.Campaign.Status = "save";
                e.Campaign.SendTime = null;
                return true;
            });
        }

        // ---- templates, reports, groups ----

        public Task<IEnumerable<Template>> GetAllAsync(TemplateRequest r = null)
        {
            return Read<IEnumerable<Template>>(s => Store.Page(s.Templates, r).ToList());
        }

        public Task<Report> GetReportAsync(string campaignId, BaseRequest r = null)
        {
            return Read(s =>
            {
                var e = s.Campaign(campaignId);
                var acts = e.Activity.SelectMany(x => (x.Activity ?? new MemberActivity[0]).Select(m => new { x.EmailAddress, m.Action })).ToList();
                // Mailchimp's report splits bounces into hard, soft and syntax errors. Here every
                // Bounce action counts as hard, SoftBounces and SyntaxErrors stay 0, and
                // EmailsSent is the number of addresses stored at send.
                return new Report
                {
                    EmailsSent = e.SentTo.Count,
                    Bounces = new Bounces { HardBounces = acts.Count(x => x.Action == EmailAction.Bounce) },
                    Opens = new Opens { OpensTotal = acts.Count(x => x.Action == EmailAction.Open), UniqueOpens = acts.Where(x => x.Action == EmailAction.Open).Select(x => x.EmailAddress).Distinct().Count() },
                    Clicks = new Clicks { ClicksTotal = acts.Count(x => x.Action == EmailAction.Click), UniqueClicks = acts.Where(x => x.Action == EmailAction.Click).Select(x => x.EmailAddress).Distinct().Count() }
                };
            });
        }

        public Task<EmailResponse> GetEmailActivitiesResponseAsync(string campaignId, QueryableBaseRequest r = null)
        {
            return Read(s => new EmailResponse { EmailActivities = Store.Page(s.Campaign(campaignId).Activity, r).ToList() });
        }

        Task<IEnumerable<InterestCategory>> IInterestCategoryLogic.GetAllAsync(string listId, InterestCategoryRequest r)
        {
            return Read<IEnumerable<InterestCategory>>(s => s.Audience(listId).InterestCategories.Select(c => new InterestCategory { Id = c.Id, Title = c.Title }).ToList());
        }

        Task<IEnumerable<Interest>> IInterestLogic.GetAllAsync(string listId, string categoryId, QueryableBaseRequest r)
        {
            return Read<IEnumerable<Interest>>(s =>
            {
                var c = s.Audience(listId).InterestCategories.FirstOrDefault(x => x.Id == categoryId);
                if (c == null) throw new MailChimpException(404, "The requested resource could not be found: interest category " + categoryId);
                return Store.Page(c.Interests, r).ToList();
            });
        }
    }
}
