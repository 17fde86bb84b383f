namespace SpecificationDatabase
{
    /// <summary>
    /// Software ids of the licence database (AspNetSoftwares.Id), as MCSettings.PackageToSoftware
    /// names them where it has them.
    /// </summary>
    public enum LicenseGUID
    {
        AutoCADAppID = 250,
        ProjectSpecification = 301,
        BriefcasePro = 502,
        RevitAppID = 251,
        InventorAppID = 252,
        DataWarehouse = 900
    }
}
