''' <summary>
''' Makes the key code that goes with a new default page to the series managers.
''' </summary>
Public Class CDkey
    Public Modulus As Integer

    ''' <summary>
    ''' A code made from the seed and the two dates, reduced by Modulus.
    ''' </summary>
    Public Function MakeKeyCode(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Seed As String) As String
        Dim Code As Long = (CLng(StartDate.ToOADate) * 31 + CLng(EndDate.ToOADate)) Mod Modulus
        For Each Character As Char In Seed
            Code = (Code * 31 + AscW(Character)) Mod Modulus
        Next
        Return CStr(Code)
    End Function
End Class
