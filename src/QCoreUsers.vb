' Collects user records in memory: AddUser converts its two Decimal arguments to strings with CStr
' and appends a User built from all five values.
Option Strict On

''' <summary>
''' Users holds the users that AddUser adds, in the order given.
''' </summary>
Public Class QCoreUsers
    Public Users As IList(Of User) = New List(Of User)

    Public Sub AddUser(ByVal userID As String, ByVal userCD As Decimal, ByVal usernm As Decimal, ByVal brCode As String, ByVal pswrd As String)
        Users.Add(New User(userID, CStr(userCD), CStr(usernm), brCode, pswrd))
    End Sub

    ''' <summary>
    ''' A value type: an element read from Users is a copy, so changing its fields leaves the stored
    ''' entry unchanged.
    ''' </summary>
    Public Structure User
        Dim userID As String
        Dim userCD As String
        Dim usernm As String
        Dim brCode As String
        Dim pswrd As String

        Public Sub New(ByVal userID As String, ByVal userCD As String, ByVal usernm As String, ByVal brCode As String, ByVal pswrd As String)
            Me.userID = userID
            Me.userCD = userCD
            Me.usernm = usernm
            Me.brCode = brCode
            Me.pswrd = pswrd
        End Sub
    End Structure
End Class
