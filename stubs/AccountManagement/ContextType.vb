' Stand-in for Mono's missing System.DirectoryServices.AccountManagement: only the local machine store.
Public Enum ContextType
    Machine = 0
End Enum
