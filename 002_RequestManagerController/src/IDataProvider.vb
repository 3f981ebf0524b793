''' <summary>
''' Joins four repository contracts into one provider, labelled by ProviderType.
''' </summary>
Public Interface IDataProvider
    Inherits IIdentityRepository, IConnectionRepository, IManagedFileRepository, IRequestRepository

    ReadOnly Property ProviderType As String
End Interface
