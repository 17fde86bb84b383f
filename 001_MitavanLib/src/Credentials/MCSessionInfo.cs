using System.Text;

/// <summary>
/// mc session info.
/// 
/// </summary>
namespace Mitavan.Lib.Credentials
{

    public class MCSessionInfo
    {

        /* the mc session id */
        public StringBuilder sessionIdBuffer;
        public int sessionIdBufferSize;
        public StringBuilder hijackerBuffer;
        public int hijackerBufferSize;

        /* if the current user's data (profile, software, company) is 
         * collected or not */
        public bool dataCollected;

        /* This is used for referencing current users Identity info */
        public string DataSecurityStamp;

        public MCSessionInfo()
        {
            Init();
            LoadInfo();

        }

        private void Init()
        {
            sessionIdBufferSize = 40;
            sessionIdBuffer = new StringBuilder(sessionIdBufferSize);
            hijackerBufferSize = 128;
            hijackerBuffer = new StringBuilder(hijackerBufferSize);
            dataCollected = false;
        }

        /// <summary>
        /// reads the info from the config file
        /// </summary>
        public void LoadInfo()
        {
            sessionIdBuffer.Clear();
            sessionIdBuffer.Append(MCSettings.mcSessionId);
            hijackerBuffer.Clear();
            hijackerBuffer.Append(MCSettings.mcHijacker);
            dataCollected = MCSettings.dataCollected;
        }

        /// <summary>
        /// writes the info to the config file.
        /// </summary>
        public void SaveInfo()
        {
            MCSettings.mcSessionId = sessionIdBuffer.ToString();
            MCSettings.mcHijacker = hijackerBuffer.ToString();
            MCSettings.dataCollected = dataCollected;
            MCSettings.SaveXML();
        }
        public void Clear()
        {
            Init();
        }
    }
}
