// Stand-in for System.DirectoryServices.AccountManagement (not in Mono): the machine's users and groups are read from
// /etc/passwd and /etc/group; the environment variable GROUP_FILE points the group lookup at another file.
// Only the members DataWarehouseTray's modVars calls; Dispose has nothing to release.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace System.DirectoryServices.AccountManagement
{
    public enum ContextType { Machine }

    public class PrincipalContext : IDisposable
    {
        public void Dispose() { }

        internal readonly string[][] users;
        internal readonly string[][] groups;

        public PrincipalContext(ContextType contextType)
        {
            users = Read("/etc/passwd");
            groups = Read(Environment.GetEnvironmentVariable("GROUP_FILE") ?? "/etc/group");
        }

        // name:password:id:group id or member list:...
        private static string[][] Read(string path)
        {
            return File.ReadAllLines(path).Where(l => l.Length > 0 && l[0] != '#').Select(l => l.Split(':')).Where(f => f.Length > 3).ToArray();
        }
    }

    public class Principal : IDisposable
    {
        public void Dispose() { }

        internal string primaryGroupId;

        internal Principal(PrincipalContext context)
        {
            Context = context;
        }

        public PrincipalContext Context { get; }

        public string Name { get; set; }

        /// <summary>
        /// The user's primary group (its group id in the passwd file) and every group that lists the user as a member.
        /// </summary>
        public PrincipalSearchResult<Principal> GetGroups()
        {
            return new PrincipalSearchResult<Principal>(Context.groups
                .Where(g => g[2] == primaryGroupId || g[3].Split(',').Contains(Name))
                .Select(g => new Principal(Context) { Name = g[0] }));
        }

        public override string ToString()
        {
            return Name;
        }
    }

    public class UserPrincipal : Principal
    {
        public UserPrincipal(PrincipalContext context) : base(context)
        {
        }
    }

    public class PrincipalSearcher : IDisposable
    {
        public void Dispose() { }

        public Principal QueryFilter { get; set; }

        public PrincipalSearchResult<Principal> FindAll()
        {
            return new PrincipalSearchResult<Principal>(QueryFilter.Context.users
                .Where(u => u[0] == QueryFilter.Name)
                .Select(u => new UserPrincipal(QueryFilter.Context) { Name = u[0], primaryGroupId = u[3] }));
        }
    }

    public class PrincipalSearchResult<T> : IEnumerable<T>, IDisposable
    {
        public void Dispose() { }

        private readonly IEnumerable<T> items;

        internal PrincipalSearchResult(IEnumerable<T> items)
        {
            this.items = items;
        }

        public IEnumerator<T> GetEnumerator()
        {
            return items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
