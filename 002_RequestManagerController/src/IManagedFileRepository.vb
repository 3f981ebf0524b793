' Stores file metadata, where a record is identified by its file type and name.
Imports System.Collections.Generic

Public Interface IManagedFileRepository
    ' --- File Metadata ---
    Function GetFileMetadata() As List(Of FileData)
    Sub UpsertFileMetadata(fileData As FileData)
    Sub DeleteFileMetadata(fileType As String, fileName As String)
End Interface
