namespace Mitavan.Lib.Credentials.Legacy
{
    /// <summary>
    /// A release or installer file of a software product; isApp marks the app installer.
    /// </summary>
    public class AspNetSoftwaresFiles
    {
        public int Id { get; set; }
        public int SoftwareId { get; set; }
        public string Name { get; set; }
        public string Version { get; set; }
        public string FilePath { get; set; }
        public string Notes { get; set; }
        public string SilentArg { get; set; }
        public long FileSize { get; set; }
        public System.DateTime Date { get; set; }
        public bool isActive { get; set; }
        public bool isApp { get; set; }
        public bool isFile { get; set; }
        public bool isDataRelated { get; set; }
        public bool isPrereq { get; set; }
        public int Sort { get; set; }
    
        public virtual AspNetSoftwares AspNetSoftwares { get; set; }
    }
}
