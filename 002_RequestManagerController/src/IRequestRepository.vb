''' <summary>
''' Combines the request definition, history and sharing contracts in one type.
''' </summary>
Public Interface IRequestRepository
    Inherits IRequestDefinitionRepository, IRequestHistoryRepository, IRequestSharingRepository
End Interface
