namespace Mitavan.Lib.Credentials
{
    /// <summary>
    /// the package and display name of the running software (a row of MCSettings.PackageToSoftware)
    /// </summary>
    public class MCExtensionInfo
    {
        public string Pkg;
        public string Name;

        public MCExtensionInfo(int softwareId)
        {
            foreach (System.Data.DataRow dr in MCSettings.PackageToSoftware().Select("id=" + softwareId))
            {
                Pkg = dr["pkg"].ToString();
                Name = dr["name"].ToString();
            }
        }
    }
}
