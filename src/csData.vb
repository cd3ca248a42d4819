' Holds one record as a flat set of public auto-properties with no behaviour of its own. Most text
' properties start as empty strings, so they are not Nothing on a new instance.
Imports Newtonsoft.Json

Public Class csData
    ''' <summary>
    ''' Both Integer properties start at 0 until assigned.
    ''' </summary>
    Public Property scratchcardid As Integer
    Public Property scratchcardno As Integer
    Public Property software As String = ""
    Public Property partnerid As String = ""
    Public Property partnername As String = ""
    Public Property partnercode As String = ""
    Public Property status As String = ""
    Public Property entrydate As String = ""
    Public Property activationdate As String = ""
    ''' <summary>
    ''' Has no As clause, so it is typed Object and starts as Nothing rather than an empty string,
    ''' unlike its typed neighbours.
    ''' </summary>
    Public Property validupto
    Public Property amcduedate As String = ""
    Public Property softcategory As String = ""
    Public Property macid As String = ""
    Public Property userid As String = ""
    Public Property companyid As String = ""
    Public Property companyname As String = ""
    Public Property city As String = ""
    Public Property mobile As String = ""
    Public Property email As String = ""
    Public Property overtaker As String = ""
    Public Property version As String = ""
    Public Property needtoverify As String = ""
    Public Property remarks As String = ""
    Public Property cpuid As String = ""
    Public Property mbid As String = ""
    Public Property gstno As String = ""
    Public Property product As String = ""
    ''' <summary>
    ''' This property and the five after it have no As clause, so they are Object, start as Nothing,
    ''' and accept values of any type.
    ''' </summary>
    Public Property amcno
    Public Property surrender
    Public Property surrenderdate
    Public Property reason
    Public Property replacekey
    Public Property replacecategory
    Public Property requestbyid As String = ""
    Public Property requestbyname As String = ""
    Public Property veripsw As String = ""
End Class
