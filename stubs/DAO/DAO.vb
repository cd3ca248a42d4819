' Stand-in for Microsoft's DAO/Jet engine, which is a Windows COM library and can't be had here.
' It holds only the members MandiSynch calls. The .mdb files are SQLite files, opened through
' Mono.Data.Sqlite; the Jet SQL is passed on as written, but for SELECT TOP n and #date# literals.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace DAO

    Public Class DBEngine
        ''' <summary>Opens an existing .mdb (a SQLite file here). The password in Connect is not used.</summary>
        Public Function OpenDatabase(ByVal Name As String, Optional ByVal Exclusive As Object = False,
                                     Optional ByVal [ReadOnly] As Object = False, Optional ByVal Connect As Object = "") As Database
            Dim fullPath As String = Name.Replace("\"c, Path.DirectorySeparatorChar)
            If Not File.Exists(fullPath) Then Throw New FileNotFoundException("Could not find file '" & Name & "'.", Name)
            Dim cn As New SqliteConnection("Data Source=" & fullPath & ";FailIfMissing=True")
            cn.Open()
            Return New Database(cn)
        End Function
    End Class

    Public Class Database
        Private ReadOnly cn As SqliteConnection

        Friend Sub New(ByVal connection As SqliteConnection)
            cn = connection
        End Sub

        Public Function OpenRecordset(ByVal Name As String) As Recordset
            Using cmd As New SqliteCommand(ToSqlite(Name), cn), reader As IDataReader = cmd.ExecuteReader()
                Return New Recordset(reader)
            End Using
        End Function

        Public Sub Execute(ByVal Query As String)
            Using cmd As New SqliteCommand(ToSqlite(Query), cn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ' Rewrites the two Jet forms SQLite lacks: SELECT TOP n ... and #dd-MMM-yy# dates.
        Private Shared Function ToSqlite(ByVal sql As String) As String
            sql = Regex.Replace(sql, "#([^#]+)#", Function(m) "'" & DateTime.ParseExact(m.Groups(1).Value, "dd-MMM-yy", CultureInfo.CurrentCulture).ToString("yyyy-MM-dd") & "'")
            Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If top.Success Then sql = "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
            Return sql
        End Function
    End Class

    ''' <summary>The rows of a query, read at once; rs!Name gives a field's value (DBNull for Null).</summary>
    Public Class Recordset
        Private ReadOnly rows As New List(Of Dictionary(Of String, Object))
        Private position As Integer

        Friend Sub New(ByVal reader As IDataReader)
            While reader.Read()
                Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To reader.FieldCount - 1
                    row(reader.GetName(i)) = reader.GetValue(i)
                Next
                rows.Add(row)
            End While
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return position >= rows.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Name As String) As Object
            Get
                If EOF Then Throw New InvalidOperationException("No current record.")
                If Not rows(position).ContainsKey(Name) Then Throw New IndexOutOfRangeException("Item not found in this collection: " & Name)
                Return rows(position)(Name)
            End Get
        End Property

        Public Sub MoveNext()
            position += 1
        End Sub

        Public Sub Close()
            rows.Clear()
        End Sub
    End Class

End Namespace
