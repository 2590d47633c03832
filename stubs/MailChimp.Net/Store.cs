// Stands in for the MailChimp.Net client library (mailing platform): the platform's data, kept in one local JSON file
// named by the MAILCHIMP_STORE_FILE variable or the MailChimpStoreFile setting of the program, read on each call and
// written after each change.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using MailChimp.Net.Core;
using MailChimp.Net.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace MailChimp.Net
{
    internal class Store
    {
        public string ApiKey;
        public int NextSegmentId = 1;
        public List<Audience> Lists = new List<Audience>();
        public List<Template> Templates = new List<Template>();
        public List<CampaignEntry> Campaigns = new List<CampaignEntry>();

        static readonly object Gate = new object();
        static readonly JsonSerializerSettings Json = new JsonSerializerSettings
        {
            Formatting = Formatting.Indented,
            NullValueHandling = NullValueHandling.Ignore,
            Converters = { new StringEnumConverter() }
        };

        internal static string FilePath
        {
            get
            {
                string p = Environment.GetEnvironmentVariable("MAILCHIMP_STORE_FILE");
                if (string.IsNullOrEmpty(p)) p = ConfigurationManager.AppSettings["MailChimpStoreFile"];
                if (string.IsNullOrEmpty(p)) p = "MailChimpStore.json";
                return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p);
            }
        }

        /// <summary>Runs one call against the store: a refusal or any failure comes back as a faulted task.</summary>
        internal static Task<T> Call<T>(string key, bool write, Func<Store, T> work)
        {
            try
            {
                lock (Gate)
                {
                    Store s = File.Exists(FilePath)
                        ? JsonConvert.DeserializeObject<Store>(File.ReadAllText(FilePath), Json) ?? new Store()
                        : new Store();
                    // Only a store that already holds a key compares it, so a store with no key
                    // accepts any key, whereas the platform answers an invalid key with 401.
                    if (!string.IsNullOrEmpty(s.ApiKey) && s.ApiKey != key)
                        throw new MailChimpException(401, "Your API key may be invalid, or you've attempted to access the wrong datacenter.");
                    // The work runs at once under the lock, and the returned task is already
                    // complete, unlike the library, whose calls wait on an HTTP request.
                    T result = work(s);
                    if (write) File.WriteAllText(FilePath, JsonConvert.SerializeObject(s, Json));
                    return Task.FromResult(result);
                }
            }
            catch (Exception ex)
            {
                return Task.FromException<T>(ex);
            }
        }

        internal static T Copy<T>(T o)
        {
            return JsonConvert.DeserializeObject<T>(JsonConvert.SerializeObject(o, Json), Json);
        }

        internal static string NewId()
        {
            return Guid.NewGuid().ToString("N").Substring(0, 10);
        }

        internal static string Hash(string email)
        {
            using (var md5 = MD5.Create())
                return string.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes((email ?? "").ToLowerInvariant())).Select(b => b.ToString("x2")));
        }

        internal static IEnumerable<T> Page<T>(IEnumerable<T> items, QueryableBaseRequest r)
        {
            if (r == null) return items;
            items = items.Skip(r.Offset);
            // A request without a positive Limit gets every remaining item, whereas the platform
            // returns 10 items when no count is sent.
            return r.Limit > 0 ? items.Take(r.Limit) : items;
        }

        internal Audience Audience(string listId)
        {
            var a = Lists.FirstOrDefault(l => l.Id == listId);
            if (a == null) throw new MailChimpException(404, "The requested resource could not be found: list " + listId);
            return a;
        }

        internal CampaignEntry Campaign(string id)
        {
            var c = Campaigns.FirstOrDefault(e => e.Campaign.Id == id);
            if (c == null) throw new MailChimpException(404, "The requested resource could not be found: campaign " + id);
            return c;
        }

        /// <summary>A campaign as the platform hands it out: audience, recipients, report summary and archive page filled in.</summary>
        internal Campaign Out(CampaignEntry e)
        {
            var c = Copy(e.Campaign);
            if (c.Settings == null) c.Settings = new Setting();
            if (c.Recipients == null) c.Recipients = new Recipient();
            var a = Lists.FirstOrDefault(l => l.Id == c.Recipients.ListId);
            c.Recipients.ListName = a?.Name;
            c.Recipients.ListIsActive = a != null;
            int seg = c.Recipients.SegmentOptions?.SavedSegmentId ?? 0;
            if (seg == 0) c.Recipients.SegmentOptions = null;
            else c.Recipients.SegmentText = a?.Segments.FirstOrDefault(s => s.Id == seg)?.Name;
            c.Recipients.RecipientCount = c.Status == "sent" ? e.SentTo.Count : (a == null ? 0 : Targeted(a, seg).Count);
            if (c.Status == "sent")
            {
                var acts = e.Activity.SelectMany(x => (x.Activity ?? new MemberActivity[0]).Select(m => new { x.EmailAddress, m.Action })).ToList();
                int sent = Math.Max(e.SentTo.Count, 1);
                c.ReportSummary = new ReportSummary
                {
                    Opens = acts.Count(x => x.Action == EmailAction.Open),
                    Clicks = acts.Count(x => x.Action == EmailAction.Click),
                    OpenRate = (double)acts.Where(x => x.Action == EmailAction.Open).Select(x => x.EmailAddress).Distinct().Count() / sent,
                    ClickRate = (double)acts.Where(x => x.Action == EmailAction.Click).Select(x => x.EmailAddress).Distinct().Count() / sent
                };
            }
            // The archive page is a local HTML file that holds only the subject, the sender and
            // the template name, and its file URI becomes both archive URLs; the platform's
            // archive page is hosted and shows the sent content.
            string page = Path.Combine(Path.GetDirectoryName(FilePath), "archive", c.Id + ".html");
            Directory.CreateDirectory(Path.GetDirectoryName(page));
            var t = Templates.FirstOrDefault(x => x.Id == c.Settings.TemplateId);
            File.WriteAllText(page, "<html><head><title>" + c.Settings.SubjectLine + "</title></head><body><h1>" + c.Settings.SubjectLine +
                "</h1><p>" + c.Settings.FromName + " &lt;" + c.Settings.ReplyTo + "&gt;</p><p>" + (t?.Name ?? "") + "</p></body></html>");
            c.ArchiveUrl = new Uri(page).AbsoluteUri;
            c.LongArchiveUrl = c.ArchiveUrl;
            return c;
        }

        /// <summary>The subscribed addresses a campaign reaches: the whole audience, or the members of its saved segment.</summary>
        internal List<string> Targeted(Audience a, int segmentId)
        {
            var seg = segmentId == 0 ? null : a.Segments.FirstOrDefault(s => s.Id == segmentId);
            return a.Members.Where(m => m.Status == Status.Subscribed)
                .Select(m => m.EmailAddress.ToLowerInvariant())
                .Where(e => segmentId == 0 || (seg != null && seg.Members.Contains(e))).ToList();
        }
    }

    internal class Audience
    {
        public string Id;
        public string Name;
        public string PermissionReminder;
        public Contact Contact;
        public CampaignDefaults CampaignDefaults;
        public List<MergeField> MergeFields = new List<MergeField>();
        public List<Member> Members = new List<Member>();
        public List<StaticSegment> Segments = new List<StaticSegment>();
        public List<Category> InterestCategories = new List<Category>();

        internal Member Find(string emailOrHash)
        {
            string k = (emailOrHash ?? "").ToLowerInvariant();
            return Members.FirstOrDefault(m => m.EmailAddress.ToLowerInvariant() == k || Store.Hash(m.EmailAddress) == k);
        }

        internal Member Get(string emailOrHash)
        {
            var m = Find(emailOrHash);
            if (m == null) throw new MailChimpException(404, "The requested resource could not be found: member " + emailOrHash);
            return m;
        }

        /// <summary>A member as the platform hands it out: id, audience, every merge field of the audience, tags.</summary>
        internal Member Out(Member stored)
        {
            var m = Store.Copy(stored);
            string e = m.EmailAddress.ToLowerInvariant();
            m.Id = Store.Hash(e);
            m.ListId = Id;
            foreach (var f in MergeFields)
                if (!m.MergeFields.ContainsKey(f.Tag)) m.MergeFields[f.Tag] = "";
            m.Tags = Segments.Where(s => s.Members.Contains(e)).Select(s => new MemberTag { Id = s.Id, Name = s.Name }).ToList();
            m.TagsCount = m.Tags.Count;
            return m;
        }
    }

    internal class StaticSegment
    {
        public int Id;
        public string Name;
        public List<string> Members = new List<string>();
    }

    internal class Category
    {
        public string Id;
        public string Title;
        public List<Interest> Interests = new List<Interest>();
    }

    internal class CampaignEntry
    {
        public Campaign Campaign;
        public List<string> SentTo = new List<string>();
        public List<EmailActivity> Activity = new List<EmailActivity>();
    }
}
