/*
 * Represents a login identity: an id, its enciphered password, and a profile loaded from
 * MCSettings when constructed. UpdateProfileInfo applies a profile map and writes the result back
 * to MCSettings.
 */
using System.Collections.Generic;

namespace Mitavan.Lib.Credentials
{
    public class MCUser
    {
        public string mcId;
        public string encipheredPassword;
        public string mcPassword;
        public MCProfileInfo profileInfo;

        /// <summary>
        /// A null or empty mcId falls back to the last id kept in MCSettings.mcIdLast.
        /// </summary>
        public MCUser(string mcId = null, string encipheredPassword = null)
        {
            if (!string.IsNullOrEmpty(mcId))
            {
                this.mcId = mcId;
            }
            else
            {
                this.mcId = MCSettings.mcIdLast;
            }

            this.encipheredPassword = encipheredPassword;
            profileInfo = new MCProfileInfo();
            profileInfo.LoadInfo();

        }

        public bool UpdateProfileInfo(Dictionary<string, string> profileMap)
        {
            if (profileInfo != null)
            {
                profileInfo.Update(profileMap);
                profileInfo.SaveInfo(mcId);
                return true;
            }
            // False only when profileInfo is null; Clear resets the profile but keeps the object,
            // so later updates still succeed.
            return false;
        }

        public void LoadEncipheredPassword()
        {
            encipheredPassword = MCSettings.mcPassword;
        }

        public void Clear()
        {
            mcId = null;
            encipheredPassword = null;
            if (profileInfo != null)
            {
                profileInfo.Clear();
            }
        }

    } // mcUser
} // namespace Mitavan.Lib.Credentials
