// Stand-in for System.DirectoryServices.AccountManagement (Windows' Active Directory and SAM
// account library) at run time under Mono, which does not ship it. Code built against the real
// reference assembly loads this one instead, so that its methods that name these types compile
// and run their other paths: the worker's user groups when it has no user interface (SyncObjSecurity,
// 027) and the jobs that touch MigratePro (009). Only the members those callers name are here.
// Accounts are Windows only: every member throws PlatformNotSupportedException, so the callers
// keep their own error paths. Never referenced at compile time; copied next to the test
// assemblies. On Windows the real, strong-named library is loaded instead.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Security.Principal;

namespace System.DirectoryServices.AccountManagement
{
    static class WindowsOnly
    {
        public static Exception Refusal()
        {
            return new PlatformNotSupportedException("Active Directory and local (SAM) accounts are Windows only.");
        }
    }

    public enum ContextType { Machine = 0, Domain = 1, ApplicationDirectory = 2 }

    public class PrincipalContext : IDisposable
    {
        public PrincipalContext(ContextType contextType, string name) { throw WindowsOnly.Refusal(); }
        public string Name { get { throw WindowsOnly.Refusal(); } }
        public void Dispose() { }
    }

    public abstract class Principal : IDisposable
    {
        public Guid? Guid { get { throw WindowsOnly.Refusal(); } }
        public string DistinguishedName { get { throw WindowsOnly.Refusal(); } }
        public string SamAccountName { get { throw WindowsOnly.Refusal(); } }
        public string UserPrincipalName { get { throw WindowsOnly.Refusal(); } set { throw WindowsOnly.Refusal(); } }
        public SecurityIdentifier Sid { get { throw WindowsOnly.Refusal(); } }
        public string Name { get { throw WindowsOnly.Refusal(); } set { throw WindowsOnly.Refusal(); } }
        public string DisplayName { get { throw WindowsOnly.Refusal(); } set { throw WindowsOnly.Refusal(); } }
        public string Description { get { throw WindowsOnly.Refusal(); } set { throw WindowsOnly.Refusal(); } }
        public void Save() { throw WindowsOnly.Refusal(); }
        public void Delete() { throw WindowsOnly.Refusal(); }
        public void Dispose() { }
    }

    public abstract class AuthenticablePrincipal : Principal
    {
        public void ExpirePasswordNow() { throw WindowsOnly.Refusal(); }
    }

    public class UserPrincipal : AuthenticablePrincipal
    {
        public UserPrincipal(PrincipalContext context, string samAccountName, string password, bool enabled) { throw WindowsOnly.Refusal(); }
        public static UserPrincipal Current { get { throw WindowsOnly.Refusal(); } }
        public static UserPrincipal FindByIdentity(PrincipalContext context, string identityValue) { throw WindowsOnly.Refusal(); }
        public PrincipalSearchResult<Principal> GetAuthorizationGroups() { throw WindowsOnly.Refusal(); }
    }

    public class GroupPrincipal : Principal
    {
        public GroupPrincipal(PrincipalContext context, string samAccountName) { throw WindowsOnly.Refusal(); }
        public static GroupPrincipal FindByIdentity(PrincipalContext context, string identityValue) { throw WindowsOnly.Refusal(); }
        public bool? IsSecurityGroup { get { throw WindowsOnly.Refusal(); } set { throw WindowsOnly.Refusal(); } }
        public PrincipalCollection Members { get { throw WindowsOnly.Refusal(); } }
        public new void Dispose() { }
    }

    public class PrincipalCollection : IEnumerable<Principal>
    {
        private PrincipalCollection() { }
        public void Add(Principal principal) { throw WindowsOnly.Refusal(); }
        public IEnumerator<Principal> GetEnumerator() { throw WindowsOnly.Refusal(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class PrincipalSearchResult<T> : IEnumerable<T>, IDisposable
    {
        private PrincipalSearchResult() { }
        public IEnumerator<T> GetEnumerator() { throw WindowsOnly.Refusal(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
        public void Dispose() { }
    }
}
