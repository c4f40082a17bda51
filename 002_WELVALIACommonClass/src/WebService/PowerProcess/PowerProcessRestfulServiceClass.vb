' Fetches text from a PowerProcess REST endpoint. The base address comes from the application
' parameters, and the path appended to it is given at construction or through a property. The
' default property downloads the combined address with the caller's encoding and returns the
' response as a string.
Imports System.Net
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary

Imports WELVALIA.CommonClass.Utility

Namespace WebService.PowerProcess
  Public Class PowerProcessRestfulServiceClass

    ''' <summary>
    ''' Path appended to the base address. After the parameterless constructor it is Nothing, which
    ''' VB's &amp; treats as an empty string, leaving the base address alone.
    ''' </summary>
    Private RestfulAppendixUriValue As String


    ' Summary: 建構式，從config中取得系統網址
    Public Sub New()

    End Sub
    ' Summary: 建構式，傳入網站路徑
    '
    ' Parameters: 
    '   argRestfulAppendixUri: 此WebService為現有系統，須在param.xml裡設定系統網址和虛擬目錄
    Public Sub New(ByVal argRestfulAppendixUri As String)
      RestfulAppendixUriValue = argRestfulAppendixUri
    End Sub
    ''' <summary>
    ''' Power Process系統的網址
    ''' </summary>
    Protected Overridable ReadOnly Property RestfulServiceURLValue() As String
      Get
        Dim url As String = WELVALIA.CommonClass.Param.Current.Application("ApplBasePage.BPMPowerProcessRestfulServiceURL")
        Return url
      End Get
    End Property
    ''' <summary>
    ''' Power Process的Restful的uri
    ''' </summary>
    Protected Property RestfulAppendixUri() As String
      Get
        Return RestfulAppendixUriValue
      End Get
      Set(ByVal value As String)
        RestfulAppendixUriValue = value
      End Set
    End Property
    ''' <summary>
    ''' 回傳給 JSON格式的webservice結果
    ''' </summary>
    Default Public ReadOnly Property Items(ByVal encode As Text.Encoding) As String
      Get
        ' Download errors are logged and swallowed, so a failure returns an empty string, just
        ' like an empty response.
        Dim result As String = ""
        Using wClient As New WebClient
        wClient.Encoding = encode
        Try
          result = wClient.DownloadString(RestfulServiceURL).ToString()
          DeBugWrite(RestfulServiceURL & "=" & result)
        Catch ex As Exception
          DeBugWrite(ex.ToString)
        End Try
        End Using
        Return result
      End Get
    End Property

    Protected ReadOnly Property RestfulServiceURL() As String
      Get
        ' Joined with no separator, so the appendix must supply any slash the base lacks.
        Dim url As String = RestfulServiceURLValue & RestfulAppendixUriValue
        Return url
      End Get
    End Property
   
  End Class

End Namespace
