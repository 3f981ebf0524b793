' Builds named text substitutions from either a Parameters XML node or a list of RequestParameter
' objects and applies them to a request string. Each DataParameter holds a trimmed name and a
' trimmed replacement. DataParameters keys them by name, so a second entry with the same name
' throws on Add. ChargeDataParameters replaces every occurrence of each name in turn, turning
' certain date and time tokens into the current local time.
#Region " Options "

Option Strict On
Option Explicit On
Option Infer Off

#End Region

#Region " Imports "

Imports System.Collections.Generic
Imports System.Xml
Imports log4net
Imports log4net.Config

#End Region

#Region " RequestParameters "

Public Class DataParameter

#Region " Properties "

    Private psParameterName As String = String.Empty
    Private psReplaceBy As String = String.Empty

    Public Property ParameterName As String
        Get
            Return psParameterName
        End Get
        Set(value As String)
            ' Trimming means a Nothing value throws NullReferenceException here.
            psParameterName = value.Trim()
        End Set
    End Property

    Public Property ReplaceBy As String
        Get
            Return psReplaceBy
        End Get
        Set(value As String)
            psReplaceBy = value.Trim()
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' With no attribute name, returns the text of the child element tsName; otherwise returns the
    ''' named attribute. Any failure, such as a missing node, yields an empty string rather than an
    ''' exception.
    ''' </summary>
    Private Function GetNodeValue(ByVal toXmlRecord As System.Xml.XmlNode, _
                              ByVal tsName As String, _
                              ByVal tsAttribute As String) As String

        Try
            If tsAttribute = String.Empty Then
                Return toXmlRecord.SelectSingleNode(tsName).InnerText.TrimEnd()
            Else
                Return toXmlRecord.Attributes(tsAttribute).InnerText.TrimEnd()
            End If

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' A missing or blank Name element reaches the empty-name check below through GetNodeValue's
    ''' empty result, while a missing Value just gives an empty replacement.
    ''' </summary>
    Public Sub New(ByRef toXmlFile As System.Xml.XmlNode)

        With toXmlFile

            ParameterName = GetNodeValue(toXmlFile, "Name", "")
            ReplaceBy = GetNodeValue(toXmlFile, "Value", "")

            If ParameterName = String.Empty Then
                Throw New Exception("Parameter name cannot be empty.")
            End If

        End With

    End Sub

    ''' <summary>
    ''' Uses the same empty-name rule as the XML constructor; a Nothing Name or Value throws in the
    ''' property setters.
    ''' </summary>
    Public Sub New(ByVal toParameter As RequestParameter)
        ParameterName = toParameter.Name
        ReplaceBy = toParameter.Value
        If ParameterName = String.Empty Then
            Throw New Exception("Parameter name cannot be empty.")
        End If
    End Sub

#End Region

End Class

#End Region

#Region " DATA PARAMETERS "

#Region " RequestParameters "

Public Class DataParameters

#Region " Private "

    ''' <summary>
    ''' Keyed by ParameterName with the default case-sensitive string comparer.
    ''' </summary>
    Private ReadOnly poSQLParameters As Dictionary(Of String, DataParameter) = New Dictionary(Of String, DataParameter)()

#End Region

#Region " Public "

    Public ReadOnly Property Items() As Dictionary(Of String, DataParameter)
        Get
            Return poSQLParameters
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return poSQLParameters.Count
        End Get
    End Property

    Public Sub New(ByRef toXmlData As XmlNode)

        With toXmlData

            ' Without a Parameters child the collection stays empty; otherwise each child node of
            ' Parameters becomes one parameter.
            If Not .SelectSingleNode("Parameters") Is Nothing Then
                For Each tnNode As XmlNode In .SelectSingleNode("Parameters")
                    Dim toParameter As New DataParameter(tnNode)
                    poSQLParameters.Add(toParameter.ParameterName, toParameter)
                    toParameter = Nothing
                Next
            End If

        End With

    End Sub

    Public Sub New(ByVal toParameters As List(Of RequestParameter))
        For Each tlParameter As RequestParameter In toParameters
            Dim toParameter As New DataParameter(tlParameter)
            poSQLParameters.Add(toParameter.ParameterName, toParameter)
            toParameter = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Each replacement works on the previous result, in the dictionary's enumeration order, so a
    ''' replacement text that contains another parameter's name may be replaced again. Example: name
    ''' {D} with ReplaceBy YYYYMMDD turns "file_{D}.csv" into "file_" plus today's eight-digit date
    ''' plus ".csv". Name matching is case-sensitive.
    ''' </summary>
    Public Function ChargeDataParameters(ByVal tsDataRequest As String) As String

        Dim tsAnswer As String = tsDataRequest

        For Each toParameter As DataParameter In Items.Values
            Dim tsParameter As String = string.Empty
            Select Case toParameter.ReplaceBy
                ' Tokens must match exactly, with case. "MM" alone gives the month, while in the
                ' time forms MM gives minutes.
                Case "YYYY-MM-DD"
                    tsParameter = DateTime.Now.ToString("yyyy-MM-dd")
                Case "YYYYMMDD"
                    tsParameter = DateTime.Now.ToString("yyyyMMdd")
                Case "YYYY-MM"
                    tsParameter = DateTime.Now.ToString("yyyy-MM")
                Case "YYYYMM"
                    tsParameter = DateTime.Now.ToString("yyyyMM")
                Case "YYYY"
                    tsParameter = DateTime.Now.ToString("yyyy")
                Case "MM"
                    tsParameter = DateTime.Now.ToString("MM")
                Case "DD"
                    tsParameter = DateTime.Now.ToString("dd")
                Case "HH:MM:SS"
                    tsParameter = DateTime.Now.ToString("HH:mm:ss")
                Case "HHMMSS"
                    tsParameter = DateTime.Now.ToString("HHmmss")
                Case "HH:MM"
                    tsParameter = DateTime.Now.ToString("HH:mm")
                Case "HHMM"
                    tsParameter = DateTime.Now.ToString("HHmm")
                ' Any other value is inserted literally, including an empty string, which removes
                ' the name.
                Case Else
                    tsParameter = toParameter.ReplaceBy
            End Select
            tsAnswer = tsAnswer.Replace(toParameter.ParameterName, tsParameter)
        Next

        Return tsAnswer

    End Function

#End Region

End Class

#End Region

#End Region
