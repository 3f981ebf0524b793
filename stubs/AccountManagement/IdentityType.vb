' Stand-in for Mono's missing System.DirectoryServices.AccountManagement: identities are looked up by account name.
Public Enum IdentityType
    SamAccountName = 0
End Enum
