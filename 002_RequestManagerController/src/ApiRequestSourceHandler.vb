' Holds the HttpClient field for the partial request handler class, compiled with strict, explicit
' and non-inferred options.
#Region " Options "

    Option Strict On
    Option Explicit On
    Option Infer Off

#End Region

#Region " Imports "

Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports log4net
Imports log4net.Config
Imports MigraDoc.DocumentObjectModel
Imports MigraDoc.DocumentObjectModel.Tables
Imports MigraDoc.Rendering
Imports Npgsql

#End Region

Partial Public Class ApiRequestSourceHandler
    Protected moApiHttpClient As HttpClient

End Class
