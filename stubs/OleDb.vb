' Stand-in for the Jet OLE DB text driver, which Mono does not have (its System.Data.OleDb throws
' "OleDb is not implemented"). It reads a delimited text file as the folder's Schema.ini describes it.
' Compiled into the site only off Windows (src/XLBulkUpload.vbproj), so Windows keeps the real driver.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly ConnectionString As String
        Public Property State As ConnectionState = ConnectionState.Closed

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Sub Close()
            State = ConnectionState.Closed
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

    End Class

    Public Class OleDbDataAdapter

        Private ReadOnly selectCommandText As String
        Private ReadOnly selectConnection As OleDbConnection

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            Me.selectCommandText = selectCommandText
            Me.selectConnection = selectConnection
        End Sub

        ' Reads the file named in the select's brackets from the folder named by Data Source into one table.
        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Dim folder As String = Regex.Match(selectConnection.ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            Dim fileName As String = Regex.Match(selectCommandText, "\[([^\]]*)\]").Groups(1).Value
            Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim inSection As Boolean = False
            For Each line As String In File.ReadAllLines(folder & "Schema.ini")
                line = line.Trim()
                If line.StartsWith("[") Then
                    inSection = String.Equals(line.Trim("["c, "]"c), fileName, StringComparison.OrdinalIgnoreCase)
                ElseIf inSection AndAlso line.Contains("=") Then
                    Dim pair() As String = line.Split(New Char() {"="c}, 2)
                    settings(pair(0).Trim()) = pair(1).Trim()
                End If
            Next

            Dim table As DataTable = dataSet.Tables.Add("Table")
            Dim column As Integer = 1
            While settings.ContainsKey("Col" & column)
                table.Columns.Add(settings("Col" & column).Split(" "c)(0))
                column += 1
            End While

            Dim format As String = If(settings.ContainsKey("Format"), settings("Format"), "CSVDelimited")
            Dim delimiter As String = ","
            If format.Equals("TabDelimited", StringComparison.OrdinalIgnoreCase) Then delimiter = vbTab
            If format.StartsWith("Delimited(", StringComparison.OrdinalIgnoreCase) Then delimiter = format.Substring(10, 1)

            Dim wasClosed As Boolean = selectConnection.State = ConnectionState.Closed
            selectConnection.State = ConnectionState.Open
            Try
                Using parser As New FileIO.TextFieldParser(folder & fileName)
                    parser.SetDelimiters(delimiter)
                    parser.HasFieldsEnclosedInQuotes = True
                    If settings.ContainsKey("ColNameHeader") AndAlso Boolean.Parse(settings("ColNameHeader")) AndAlso Not parser.EndOfData Then
                        parser.ReadFields()
                    End If
                    While Not parser.EndOfData
                        table.Rows.Add(parser.ReadFields().Take(table.Columns.Count).ToArray())
                    End While
                End Using
            Finally
                If wasClosed Then selectConnection.Close()
            End Try
            Return table.Rows.Count
        End Function

    End Class

End Namespace
