' Pairs a ResultCenterItem with its file bytes as one download.
Namespace Output
    Public Class ResultCenterDownload
        Public Property Item As ResultCenterItem
        Public Property Content As Byte()
    End Class
End Namespace
