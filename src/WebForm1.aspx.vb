Option Strict On
Option Explicit On 

Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls.WebControl
Imports DAL.SqlHelper
Imports System.IO
Imports System.Exception

Public Class WebForm1
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs only on the first request, so the label is hidden once and its later visibility is
        ' kept in view state rather than reset on each postback.
        If Not IsPostBack Then
            lblError.Visible = False
        End If
    End Sub

    Private Sub btnUpLoad_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpLoad.ServerClick
        Try
            ' Runs the whole path: save the posted file, build its Schema.ini entry, read it
            ' through the text driver as XML, then pass that XML to the stored procedure. The
            ' Boolean result is not used here.
            Me.UploadData(Me.txtFileToUpload)
        Catch SqlEx As SqlException
            Throw SqlEx
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Function UploadData(ByRef FileToUpload As HtmlInputFile) As Boolean
        Dim strConnection As String
        Dim strProviderFile As String = String.Empty
        Dim strProviderFileLocation As String
        Dim strProviderFilePath As String
        Dim sqlParam As SqlParameter

        ' Reads the connection string named "Test_DataBase" from the application configuration.
        strConnection = ConfigurationManager.ConnectionStrings("Test_DataBase").ConnectionString

        strProviderFileLocation = "C:\Soldetia\"
        ' The name carries month, day, year, hour, minute, second and millisecond digits, so each
        ' upload in a different millisecond gets its own file.
        strProviderFile = "PROVIDER_FILE_" & System.DateTime.Now.ToString("MMddyyyyHHmmssfff") & ".txt"
        ' The folder string already ends with a backslash, so plain concatenation gives a full
        ' file path.
        strProviderFilePath = strProviderFileLocation & strProviderFile

        'Save the physical file to local directory
        SaveTheFileToDiskAndRename(FileToUpload, strProviderFileLocation, strProviderFilePath)
        'Read the Data from local directory file and save in string
        strProviderFile = ReadFromProviderFile(strProviderFileLocation, strProviderFile)

        ' strProviderFile now holds the XML text, not the file name. If the file was missing it is
        ' Nothing, which VB treats as equal to String.Empty, so the procedure is skipped and the
        ' function returns its default of False.
        Try
            If Not strProviderFile = String.Empty Then
                ' The ReturnValue parameter receives the procedure's RETURN code once
                ' ExecuteNonQuery completes.
                sqlParam = New SqlParameter("@RETURN_VALUE", SqlDbType.Int)
                sqlParam.Direction = ParameterDirection.ReturnValue
                ' Call Sql Helper Class
                ExecuteNonQuery(strConnection, CommandType.StoredProcedure, "BULK_UPLOAD_XML_DATA", _
                                New SqlParameter("@PROVDATA", strProviderFile), _
                                sqlParam)
                ' CBool maps a zero return code to False and any other integer to True.
                Return CBool(sqlParam.Value)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function ReadFromProviderFile(ByVal filePath As String, ByVal fileName As String) As String

        Const COL_IFPROV As String = "IfProv"
        Const COL_LICENSE As String = "License"
        Dim fileInfo As FileInfo
        Dim provDataset As DataSet
        Dim achOleDbConnection As OleDbConnection
        Dim provDataString As String
        Dim sSql As String
        Const PROVIDER_DATA As String = "Providers"
        Const PROVIDER As String = "Provider"

        fileInfo = New FileInfo(filePath & fileName)

        provDataset = New DataSet(PROVIDER_DATA)
        ' Schema.ini must be written before the driver reads the folder, because the Jet text
        ' driver looks there for the section named after the file to learn its columns.
        CreateSchemaINIFile(filePath, fileName)
        Try
            If fileInfo.Exists Then
                ' With the Jet text driver, Data Source is the folder and each file in it acts as
                ' a table.
                achOleDbConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filePath & ";Extended Properties=Text")
                sSql = "Select * from [" & fileName & "]"

                Dim oleAdapter As New OleDbDataAdapter(sSql, achOleDbConnection)
                ' Fill opens and closes the connection itself. The file must yield at least two
                ' columns, or the renaming below fails on Columns(1).
                oleAdapter.Fill(provDataset)

                With provDataset
                    .Tables(0).TableName = PROVIDER
                    .Tables(0).Columns(0).ColumnName = COL_IFPROV
                    .Tables(0).Columns(1).ColumnName = COL_LICENSE
                End With

                ' GetXml nests one Provider element per row, each with IfProv and License
                ' children, inside a Providers root.
                provDataString = provDataset.GetXml
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' The connection is Nothing when the file does not exist, so it is checked before
            ' closing.
            If Not achOleDbConnection Is Nothing Then
                If achOleDbConnection.State = ConnectionState.Open Then
                    achOleDbConnection.Close()
                End If
                achOleDbConnection.Dispose()
            End If
        End Try
        Return provDataString
    End Function

    Private Sub CreateSchemaINIFile(ByVal filePath As String, ByVal UploadfileName As String)
        Dim schemaIniFilePath As String
        Dim fs As FileStream
        Dim sw As StreamWriter

        schemaIniFilePath = filePath & "Schema.ini"

        Try
            If Not File.Exists(schemaIniFilePath) Then
                ' FileMode.Truncate needs an existing file, so an empty one is created first.
                File.Create(schemaIniFilePath).Close()
            End If
            ' Truncating drops any earlier sections, so the file only ever describes the current
            ' upload.
            fs = New FileStream(schemaIniFilePath, FileMode.Truncate)

            sw = New StreamWriter(fs)

            sw.WriteLine("[" & UploadfileName & "]")
            ' The first row is read as column names and is not returned as data.
            sw.WriteLine("ColNameHeader = True")
            sw.WriteLine("Format = CSVDelimited")
            sw.WriteLine("CharacterSet=ANSI")
            sw.WriteLine("Col1=IfProv Char Width 10")
            sw.WriteLine("Col2=License Char Width 20")

        Catch ex As Exception
            Throw ex
        Finally
            ' Closing the writer first flushes its buffered lines into the stream before the
            ' stream closes.
            If Not sw Is Nothing Then sw.Close()
            If Not fs Is Nothing Then fs.Close()
        End Try

    End Sub

    Public Function SaveTheFileToDiskAndRename(ByRef FileToUpload As HtmlInputFile, ByVal FileDirectory As String, Optional ByVal SaveAsFileNameAndPath As String = "") As Object
        Dim DirectorySeparatorCharacter As Char = System.IO.Path.DirectorySeparatorChar
        Dim fn As String

        With FileToUpload.PostedFile
            ' GetFileName removes any client-side folder from the posted name. The result is used
            ' only when no explicit target path is given.
            fn = System.IO.Path.GetFileName(.FileName)

            ' Overrides an existing file
            Try
                ' The caller here always passes a full path, so the directory branch is unused on
                ' this page. The function never assigns a return value, so it returns Nothing.
                If String.IsNullOrEmpty(SaveAsFileNameAndPath) Then
                    .SaveAs(FileDirectory & DirectorySeparatorCharacter & fn)
                Else
                    .SaveAs(SaveAsFileNameAndPath)
                End If
            Catch ex As Exception
                Throw ex
            End Try

        End With
    End Function
End Class
