// Stand-in (stubs/): the data set of the local GazOps driver stand-in (LocalGazetteer.xml beside the
// driver) and the word matching behind its searches, exact or fuzzy, scored 0 to 100.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using ZALLETIA.GazOps.Framework.GazopsCore;

namespace GazOpsStubs
{
    /// <summary>A place, street, postcode unit or address of the data set.</summary>
    public class GazRecord
    {
        public string Id, Uprn, Description, Town, StreetId, Postcode;
        public double E, N;
        public double[] Extent;            // MinX, MinY, MaxX, MaxY; null for an address
        public long Size;                  // places: population
        public string[] Lines;             // addresses: the formatted address
        public string[] Tokens;            // the words a query is matched against
        public int Core;                   // how many of them a full match names
        public List<KeyValuePair<string, string>> Fields = new List<KeyValuePair<string, string>>();

        public bool Within(GazopsEnvelope env)
        {
            if (env == null) return true;
            if (Extent == null) return E >= env.MinX && E <= env.MaxX && N >= env.MinY && N <= env.MaxY;
            GazopsEnvelope own = new GazopsEnvelope { MinX = Extent[0], MinY = Extent[1], MaxX = Extent[2], MaxY = Extent[3] };
            return env.OverlapRectangle(own) != null;
        }

        public string Field(string name)
        {
            return Fields.First(f => f.Key == name).Value;
        }
    }

    public class GazetteerData
    {
        public readonly List<GazRecord> Places = new List<GazRecord>(), Streets = new List<GazRecord>(),
            Postcodes = new List<GazRecord>(), Addresses = new List<GazRecord>();
        static readonly Dictionary<string, GazetteerData> Loaded = new Dictionary<string, GazetteerData>();
        static readonly Dictionary<string, string> Abbreviations = new Dictionary<string, string>
        {
            { "ST", "STREET" }, { "RD", "ROAD" }, { "LN", "LANE" }, { "AVE", "AVENUE" }, { "CL", "CLOSE" },
            { "DR", "DRIVE" }, { "GRN", "GREEN" }, { "SQ", "SQUARE" }
        };

        public static GazetteerData Load(string path)
        {
            path = Path.GetFullPath(path);
            lock (Loaded)
            {
                GazetteerData data;
                if (!Loaded.TryGetValue(path, out data)) Loaded[path] = data = new GazetteerData(path);
                return data;
            }
        }

        GazetteerData(string path)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(path);
            foreach (XmlElement p in doc.SelectNodes("//PLACE"))
            {
                GazRecord r = new GazRecord { Id = p.GetAttribute("id"), Description = p.GetAttribute("name"),
                    E = D(p, "e"), N = D(p, "n"), Size = long.Parse(p.GetAttribute("population")),
                    Extent = new[] { D(p, "minx"), D(p, "miny"), D(p, "maxx"), D(p, "maxy") } };
                r.Tokens = Tokenise(r.Description);
                r.Core = r.Tokens.Length;
                Add(r, "PLACE_NAME", r.Description, "PLACE_TYPE", p.GetAttribute("type"), "POPULATION", p.GetAttribute("population"));
                Places.Add(r);
            }
            foreach (XmlElement s in doc.SelectNodes("//STREET"))
            {
                string name = s.GetAttribute("name"), locality = s.GetAttribute("locality"), town = s.GetAttribute("town");
                GazRecord r = new GazRecord { Id = s.GetAttribute("id"), Town = town,
                    Description = string.Join(", ", new[] { name, locality, town }.Where(l => l != "")) };
                r.Tokens = Tokenise(name + " " + locality + " " + town);
                r.Core = Tokenise(name).Length;
                Add(r, "STREET_NAME", name, "LOCALITY", locality, "TOWN", town);
                Streets.Add(r);
            }
            foreach (XmlElement a in doc.SelectNodes("//ADDRESS"))
            {
                GazRecord street = Streets.First(s => s.Id == a.GetAttribute("street"));
                string name = a.GetAttribute("name"), number = a.GetAttribute("number"), postcode = a.GetAttribute("postcode");
                string streetName = street.Field("STREET_NAME"), locality = street.Field("LOCALITY");
                string[] lines = new[] { name, (number + " " + streetName).Trim(), locality, street.Town, postcode }.Where(l => l != "").ToArray();
                GazRecord r = new GazRecord { Id = a.GetAttribute("alias"), Uprn = a.GetAttribute("uprn"), StreetId = street.Id,
                    Town = street.Town, Postcode = postcode, E = D(a, "e"), N = D(a, "n"), Lines = lines, Description = string.Join(", ", lines) };
                r.Tokens = Tokenise(string.Join(" ", lines));
                r.Core = Tokenise(name + " " + number + " " + streetName).Length;
                Add(r, "BUILDING_NAME", name, "BUILDING_NUMBER", number, "STREET_NAME", streetName, "LOCALITY", locality, "TOWN", street.Town, "POSTCODE", postcode);
                Addresses.Add(r);
            }
            foreach (GazRecord s in Streets) s.Extent = Bounds(Addresses.Where(a => a.StreetId == s.Id), 25, s);
            foreach (IGrouping<string, GazRecord> unit in Addresses.GroupBy(a => a.Postcode))
            {
                GazRecord r = new GazRecord { Id = unit.Key, Description = unit.Key, Postcode = unit.Key, Town = unit.First().Town };
                r.Extent = Bounds(unit, 10, r);
                Add(r, "TOWN", r.Town, "ADDRESS_COUNT", unit.Select(a => a.Uprn).Distinct().Count().ToString());
                Postcodes.Add(r);
            }
        }

        static double D(XmlElement e, string name)
        {
            return double.Parse(e.GetAttribute(name), CultureInfo.InvariantCulture);
        }

        static void Add(GazRecord r, params string[] nameValues)
        {
            for (int i = 0; i < nameValues.Length; i += 2) r.Fields.Add(new KeyValuePair<string, string>(nameValues[i], nameValues[i + 1]));
        }

        /// <summary>The bounds of the addresses widened by margin metres; their centre becomes the record's point.</summary>
        static double[] Bounds(IEnumerable<GazRecord> addresses, double margin, GazRecord owner)
        {
            double[] b = { addresses.Min(a => a.E) - margin, addresses.Min(a => a.N) - margin, addresses.Max(a => a.E) + margin, addresses.Max(a => a.N) + margin };
            owner.E = Math.Round((b[0] + b[2]) / 2);
            owner.N = Math.Round((b[1] + b[3]) / 2);
            return b;
        }

        public GazRecord FindPostcode(string postcode)
        {
            string wanted = Regex.Replace((postcode ?? "").ToUpperInvariant(), "\\s", "");
            return Postcodes.FirstOrDefault(p => p.Id.Replace(" ", "") == wanted);
        }

        public static string[] Tokenise(string text)
        {
            return Regex.Split((text ?? "").ToUpperInvariant(), "[^A-Z0-9]+").Where(w => w != "")
                .Select(w => Abbreviations.ContainsKey(w) ? Abbreviations[w] : w).ToArray();
        }

        /// <summary>
        /// Records within the envelope that match every word of the query, best first. A word matches
        /// a record's word when equal, or in fuzzy mode when it starts it (3 letters or more) or is one
        /// edit away (4 letters or more; two edits from 7). The score is the summed word similarity over
        /// the larger of the query's and the record's core word counts.
        /// </summary>
        public static List<KeyValuePair<GazRecord, double>> Search(IEnumerable<GazRecord> records, string query, bool fuzzy, GazopsEnvelope env)
        {
            string[] words = Tokenise(query);
            List<KeyValuePair<GazRecord, double>> found = new List<KeyValuePair<GazRecord, double>>();
            if (words.Length == 0) return found;
            foreach (GazRecord r in records.Where(r => r.Within(env)))
            {
                double sum = 0;
                foreach (string w in words)
                {
                    double best = r.Tokens.Max(t => Similarity(w, t, fuzzy));
                    if (best == 0) { sum = 0; break; }
                    sum += best;
                }
                if (sum > 0) found.Add(new KeyValuePair<GazRecord, double>(r, Math.Round(100 * sum / Math.Max(words.Length, r.Core))));
            }
            return found.OrderByDescending(f => f.Value).ThenBy(f => f.Key.Description, StringComparer.Ordinal).ToList();
        }

        static double Similarity(string word, string target, bool fuzzy)
        {
            if (word == target) return 1;
            if (!fuzzy) return 0;
            if (word.Length >= 3 && target.StartsWith(word, StringComparison.Ordinal)) return (double)word.Length / target.Length;
            int allowed = word.Length >= 7 ? 2 : word.Length >= 4 ? 1 : 0;
            int d = Distance(word, target);
            return d <= allowed ? 1 - (double)d / Math.Max(word.Length, target.Length) : 0;
        }

        static int Distance(string a, string b)
        {
            int[] row = Enumerable.Range(0, b.Length + 1).ToArray();
            for (int i = 1; i <= a.Length; i++)
            {
                int diagonal = row[0];
                row[0] = i;
                for (int j = 1; j <= b.Length; j++)
                {
                    int above = row[j];
                    row[j] = Math.Min(Math.Min(row[j] + 1, row[j - 1] + 1), diagonal + (a[i - 1] == b[j - 1] ? 0 : 1));
                    diagonal = above;
                }
            }
            return row[b.Length];
        }
    }
}
