/*
 * Holds a signed-in user's profile and mirrors it to and from the static MCSettings store. Update
 * reads a flat key/value map into the named fields and collects test-category ids. It groups every
 * other custom.clp. key by package prefix and adds a dtUserSoftware row for each package that
 * MCSettings.PackageToSoftware resolves. SaveInfo copies the fields into MCSettings, with the two
 * collections as JSON, and LoadInfo reads them back in the same shape.
 */
using System.Collections.Generic;
using System.Data;
using System;
using System.Text.Json;

namespace Mitavan.Lib.Credentials
{
    public class MCProfileInfo
    {
        public string firstName, lastName, initials;
        public int lastChanged;
        public Uri userImagePath;
        public string uid, country, company;
        public int companyId;
        public List<int> TestEnterprises;
        
        /// <summary>
        /// The constructor builds only dtUserSoftware; the other three tables start null.
        /// </summary>
        public DataTable dtUserSoftware, dtCompanySoftware, dtSoftwareFiles, dtCompanySettings;
        public bool isPMAdmin, isCompanyAdmin, isProjectSpecLicensed, isSupport;
        public Dictionary<string, Dictionary<string, string>> profileData;

        public MCProfileInfo()
        {
            // Init runs before dtUserSoftware exists, which is why it clears the table with a
            // null-conditional call; profileData is then recreated because Init leaves it null.
            Init();
            /* user software data table */
            dtUserSoftware = new DataTable();
            dtUserSoftware.Columns.Add("Id");
            dtUserSoftware.Columns.Add("Name");
            dtUserSoftware.Columns.Add("Expiration", typeof(System.DateTime));
            dtUserSoftware.Columns.Add("SoftwareId");

            profileData = new Dictionary<string, Dictionary<string, string>>();
        }

        /// <summary>
        /// Resets strings and collections to null and lastChanged to -1, and removes the rows of
        /// dtUserSoftware while keeping its columns; companyId and the bool flags are left as they
        /// are.
        /// </summary>
        private void Init()
        {
            firstName = null;
            lastName = null;
            initials = null;
            lastChanged = -1;
            userImagePath = null;
            profileData = null;
            uid = null;
            country = null;
            company = null;
            TestEnterprises = null;
            dtUserSoftware?.Clear();
        }

        public void Clear()
        {
            Init();
        }

        public void Update(Dictionary<string, string> profileMap)
        {

            // Clear leaves profileData null, so it is rebuilt before any custom key is stored.
            if (profileData == null)
            {
                profileData = new Dictionary<string, Dictionary<string, string>>();
            }

            // Row ids restart at 1 on every call and advance for each custom package key, even one
            // that ends up with no row, so two such keys use ids 1 and 2.
            int idx = 1;

            foreach (KeyValuePair<string, string> pair in profileMap)
            {
                switch (pair.Key)
                {
                    case "firstname":
                        this.firstName = pair.Value;
                        break;
                    case "lastname":
                        this.lastName = pair.Value;
                        break;
                    case "lastChanged":
                        int output;
                        // A value that is not a whole number, such as "abc", sets lastChanged to
                        // -1 instead of throwing.
                        this.lastChanged = Int32.TryParse(pair.Value, out output) ? output : -1;
                        break;
                    case "userimagePath":
                        // new Uri throws UriFormatException for a value that is not an absolute
                        // URI, which stops the loop part-way.
                        this.userImagePath = new Uri(pair.Value);
                        break;
                    case "initials":
                        this.initials = pair.Value;
                        break;
                    case "uid":
                        this.uid = pair.Value;
                        break;
                    case "country":
                        this.country = pair.Value;
                        break;
                    case "company":
                        this.company = pair.Value;
                        break;
                    default:
                        // The testcat test must come first: every testcat key also contains
                        // custom.clp., so swapping the branches would file test categories as
                        // software packages.
                        if (pair.Key.Contains("custom.clp.testcat."))
                        {
                            UpdateTestEnterprises(pair.Value);
                        }
                        else if (pair.Key.Contains("custom.clp."))
                        {
                            string pkg = UpdateProfileData(pair.Key, pair.Value);
                            /* add to user's software list */
                            DataRow dr = dtUserSoftware.NewRow();
                            dr["Id"] = idx++;
                            dr["Name"] = pkg;

                            // The map has no expiration, so the row gets DateTime.MinValue.
                            dr["Expiration"] = DateTime.MinValue;

                            // Single quotes are doubled so the name stays a valid literal in the
                            // DataTable.Select expression; for pkg "a'b" the filter is pkg='a''b'.
                            string filter = "pkg='" + pkg.Replace("'", "''") + "'";
                            DataRow[] rows = MCSettings.PackageToSoftware().Select(filter);
                            // A package with no match in PackageToSoftware stays in profileData
                            // but gets no software row.
                            if (rows.Length > 0)
                            {
                                dr["SoftwareId"] = rows[0]["id"];
                                dtUserSoftware.Rows.Add(dr);
                            }
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Groups a key under the text before its first colon and returns that prefix. For
        /// "custom.clp.pkgA:seats" with value "5",
        /// profileData["custom.clp.pkgA"]["custom.clp.pkgA:seats"] becomes "5"; a key with no colon
        /// is its own group, and a repeated key overwrites its value.
        /// </summary>
        public string UpdateProfileData(string key, string value)
        {

            string[] keyParts = key.Split(':');
            string pkg = keyParts[0];

            if (profileData == null)
            {
                profileData = new Dictionary<string, Dictionary<string, string>>();
            }

            Dictionary<string, string> d;
            if (!profileData.TryGetValue(pkg, out d))
            {
                d = new Dictionary<string, string>();
                profileData[pkg] = d;
            }
            d[key] = value;

            return pkg;
        }

        /// <summary>
        /// Adds the parsed id once, so repeats are skipped; non-numeric text makes Int32.Parse
        /// throw FormatException.
        /// </summary>
        private void UpdateTestEnterprises(string value)
        {
            if (TestEnterprises == null)
            {
                TestEnterprises = new List<int>();
            }

            if (!TestEnterprises.Contains(Int32.Parse(value)))
            {
                TestEnterprises.Add(Int32.Parse(value));
            }
        }

        /// <summary>
        /// set all to its originated location
        /// </summary>
        public void SaveInfo(string mcId)
        {
            // Each step assigns one MCSettings member, with profileData and TestEnterprises stored
            // as JSON text.
            SaveUserId();
            SaveFirstName();
            SaveLastName();
            SaveLastChanged();
            SaveUserImagePath();
            SaveProfileData();
            SaveCountry();
            SaveCompany();
            SaveTestEnterprises();
        }

        private void SaveUserId()
        {
            MCSettings.mcUserId = uid;
        }

        private void SaveFirstName()
        {
            MCSettings.mcFirstName = firstName;
        }

        private void SaveLastName()
        {
            MCSettings.mcLastName = lastName;
        }

        private void SaveLastChanged()
        {
            MCSettings.mcLastChanged = lastChanged;
        }

        private void SaveUserImagePath()
        {
            MCSettings.mcUserImagePath = userImagePath?.ToString();
        }

        private void SaveProfileData()
        {
            // A null profileData, as after Clear, serializes to the JSON text null.
            MCSettings.mcProfileData = JsonSerializer.Serialize(profileData);
        }

        private void SaveCountry()
        {
            MCSettings.mcCountry = country;
        }

        private void SaveCompany()
        {
            MCSettings.mcCompany = company;
        }

        private void SaveTestEnterprises()
        {
            MCSettings.TestEnterprises = JsonSerializer.Serialize(TestEnterprises);
        }

        /// <summary>
        /// read all from its originated location
        /// </summary>
        public void LoadInfo()
        {
            // Replaces the nine stored fields from MCSettings but leaves dtUserSoftware untouched,
            // so rows from an earlier Update remain.
            this.uid = LoadUserId();
            this.firstName = LoadFirstName();
            this.lastName = LoadLastName();
            this.lastChanged = LoadLastChanged();
            this.userImagePath = LoadUserImagePath();
            this.profileData = LoadProfileData();
            this.country = LoadCountry();
            this.company = LoadCompany();
            this.TestEnterprises = LoadTestEnterprises();
        }

        private string LoadUserId()
        {
            return MCSettings.mcUserId;
        }

        private string LoadFirstName()
        {
            return MCSettings.mcFirstName;
        }

        private string LoadLastName()
        {
            return MCSettings.mcLastName;
        }

        private int LoadLastChanged()
        {
            return MCSettings.mcLastChanged;
        }

        private Uri LoadUserImagePath()
        {
            var path = MCSettings.mcUserImagePath;
            // An empty or missing stored path gives null instead of an exception from the Uri
            // constructor.
            return string.IsNullOrEmpty(path) ? null : new Uri(path);
        }

        private string LoadCountry()
        {
            return MCSettings.mcCountry;
        }

        private string LoadCompany()
        {
            return MCSettings.mcCompany;
        }

        private Dictionary<string, Dictionary<string, string>> LoadProfileData()
        {
            var json = MCSettings.mcProfileData;
            // Empty or missing stored JSON gives an empty dictionary instead of null.
            return string.IsNullOrEmpty(json) ? new Dictionary<string, Dictionary<string, string>>() : JsonSerializer.Deserialize<Dictionary<string, Dictionary<string, string>>>(json);
        }

        private List<int> LoadTestEnterprises()
        {
            var json = MCSettings.TestEnterprises;
            return string.IsNullOrEmpty(json) ? new List<int>() : JsonSerializer.Deserialize<List<int>>(json);
        }

    } // MCProfileInfo
} // namespace Mitavan.Lib.Credentials
