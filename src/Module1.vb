''' <summary>
''' The database objects and helpers that Form1 shares.
''' </summary>
Module Module1
    Public de As New DAO.DBEngine
    ''' <summary>The company database, opened by OpenComapines.</summary>
    Public cnDAO As DAO.Database
    ''' <summary>The settings database Printing.mdb beside the program.</summary>
    Public cnDAOPrinting As DAO.Database

    ''' <summary>
    ''' Gives "" for Null or Nothing, else the text without the single quotes, double quotes and
    ''' backslashes that break the server's handling of a value. Example: Ram's "A" gives Rams A.
    ''' </summary>
    Public Function CleanLicString(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "").Replace("""", "").Replace("\", "")
    End Function
End Module
