namespace Mitavan.Lib.Credentials.Legacy
{
    // Tables that the context and the entities name, but whose members no code reads; LoginModel
    // does not map them.
    public class AspNetLocations { }
    public class AspNetCompaniesManagers { }
    public class CompanyHistoryLogs { }
    public class UserHistoryLogs { }
    public class AspNetUserClaims { }
    public class AspNetUserLogins { }
    public class AspNetUserNotes { }
    public class Help_FAQs { }
    public class Help_Tags { }
    public class C__MigrationHistory { }
}
