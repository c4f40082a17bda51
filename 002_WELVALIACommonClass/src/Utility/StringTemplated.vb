' Locates and builds Antlr StringTemplate objects from .st files on disk, from a database row, or
' from a literal string. FromFile probes a fixed list of candidate files and loads the first one
' that exists, using a StringTemplateGroup rooted at that file's folder. GetSystemTpl supplies the
' root folder from AppSettings "tplPath", and FromDatabase passes the text from GetTemplate to
' FromString.
Imports Antlr.StringTemplate
Imports System.Configuration
Imports System.IO
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron
Imports System.Data

Namespace Utility
Public Class StringTemplated
    Public Shared ReadOnly Property DirName() As String
        Get
            ' The subfolder name comes from the application setting "Resource.DirName" read
            ' through Param.Current, and FromFile checks it before the bare root.
            Return Param.Current.Application("Resource.DirName")
        End Get
    End Property

    Public Shared Function GetSystemTpl(ByVal fileName As String, Optional ByVal locale As String = "") As StringTemplate
        Return StringTemplated.FromFile(ConfigurationManager.AppSettings("tplPath"), fileName, locale)
    End Function

    Public Shared Function FromFile(ByVal rootDir As String, ByVal fileName As String, Optional ByVal locale As String = "") As StringTemplate
        EZFn.DeBugWrite("root=" + rootDir + StringTemplated.DirName)
        EZFn.DeBugWrite("fileName=" + fileName)
        Try
            ' Candidates are tried in this order, first under rootDir + DirName and then under
            ' rootDir: name_locale_resource, name_resource, name_locale, name. The first file that
            ' exists wins. rootDir and DirName are joined with no separator between them. With the
            ' empty default locale, the locale candidates become name__resource.st and name_.st.
            If File.Exists(rootDir + StringTemplated.DirName & "/" + fileName + "_" + locale + "_resource.st") Then
                Return (New StringTemplateGroup("myGroup", rootDir + StringTemplated.DirName)).GetInstanceOf(fileName + "_" + locale + "_resource")
            End If
            If File.Exists(rootDir + "/" & fileName & "_" & locale & "_resource.st") Then
                Return (New StringTemplateGroup("myGroup", rootDir)).GetInstanceOf(fileName & "_" & locale & "_resource")
            End If
            If File.Exists(rootDir + StringTemplated.DirName & "/" + fileName + "_resource.st") Then
                Return (New StringTemplateGroup("myGroup", rootDir + StringTemplated.DirName)).GetInstanceOf(fileName + "_resource")
            End If
            If File.Exists(rootDir + "/" & fileName & "_resource.st") Then
                Return (New StringTemplateGroup("myGroup", rootDir)).GetInstanceOf(fileName & "_resource")
            End If

            If File.Exists(rootDir + StringTemplated.DirName & "/" + fileName + "_" + locale + ".st") Then
                Return (New StringTemplateGroup("myGroup", rootDir + StringTemplated.DirName)).GetInstanceOf(fileName + "_" + locale)
            End If
            If File.Exists(rootDir + "/" & fileName & "_" & locale & ".st") Then
                Return (New StringTemplateGroup("myGroup", rootDir)).GetInstanceOf(fileName & "_" & locale)
            End If
            If File.Exists(rootDir + StringTemplated.DirName & "/" + fileName + ".st") Then
                Return (New StringTemplateGroup("myGroup", rootDir + StringTemplated.DirName)).GetInstanceOf(fileName)
            End If
            If File.Exists(rootDir + "/" & fileName & ".st") Then
                Return (New StringTemplateGroup("myGroup", rootDir)).GetInstanceOf(fileName)
            End If
        Catch ex As Exception
            'default
            CronUtility.Log("EnterNotice GetStringTemplate Exception", ex.ToString)
        End Try
        ' This line runs when no candidate file exists or when a lookup threw, and a thrown error
        ' has already been logged. In either case the caller gets an empty template instead of an
        ' exception.
        Return New StringTemplate
    End Function

    Public Shared Function FromDatabase(ByVal tid As Integer) As StringTemplate
        ' The template text comes from the WELVALIA database by id.
        Return StringTemplated.FromString(StringTemplated.GetTemplate(tid))
    End Function

    Public Shared Function GetTemplate(ByVal tid As Integer) As String
        ' Runs the stored procedure on the WELVALIA connection with the id as @__tid and converts
        ' the single scalar it returns into the template text.
        With GenericDb.GetDbInstance
            .NewCommand("WELVALIA")
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[WELVALIA.CommonClass.humanly.HumanlyUtility_6]"
            .ParametersAdd("@__tid", tid)
            Return CStr(.ExecuteScalar)
        End With
    End Function
    Public Shared Function FromString(ByVal content As String) As StringTemplate
        Dim st As StringTemplate = New StringTemplate(content)
        Return st
    End Function
End Class
End Namespace
