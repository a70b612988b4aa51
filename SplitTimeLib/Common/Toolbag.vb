Imports System
Imports System.Security.Cryptography
Imports System.Text

Namespace Common
    Public Class Toolbag

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Pads a value shorter than two characters with a single leading zero, so "7" becomes "07"
        ''' and "" becomes "0"; values of two or more characters come back unchanged.
        ''' </summary>
        Public Function Make2(strInput As String) As String
            Dim _strInput As String = strInput
            If Len(_strInput) < 2 Then _strInput = "0" + _strInput
            Return _strInput
        End Function

        Public Function Make3(strInput As String) As String
            Dim _strInput As String = strInput
            ' Left-pads with as many zeros as needed to reach three characters, so "5" becomes
            ' "005" and "42" becomes "042"; longer values are not truncated.
            If Len(_strInput) < 3 Then _strInput = New String("0"c, 3 - Len(_strInput)) + _strInput
            Return _strInput
        End Function

#Region "FormatTagTime"
        Public Function FormatTagTime(TimeToFormat As DateTime, Optional ByVal FormatOption As TagFormatStyle = TagFormatStyle.HHMMSSDD) As String
            Dim retVal As String
            ' The default is used for any style value that none of the cases below matches.
            retVal = Format(TimeToFormat, "HH:mm:ss.ff")
            Select Case FormatOption
                Case TagFormatStyle.HHMMSS
                    retVal = Format(TimeToFormat, "HH:mm:ss")
                Case TagFormatStyle.HHMMSSDD
                    retVal = Format(TimeToFormat, "HH:mm:ss.ff")
                Case TagFormatStyle.IAAFRules
                    Dim dtPeeEsTeePlus1 As DateTime = TimeToFormat
                    Dim dtPeeEsTee As DateTime
                    ' Rounds any fractional second up to the next whole second, so 12:00:05.010
                    ' prints as 12:00:06, while exactly 12:00:05.000 stays 12:00:05; only the
                    ' Millisecond part is checked.
                    If dtPeeEsTeePlus1.Millisecond = 0 Then
                        dtPeeEsTee = dtPeeEsTeePlus1
                    Else
                        dtPeeEsTee = dtPeeEsTeePlus1.AddSeconds(1)
                    End If
                    retVal = Format(dtPeeEsTee, "HH:mm:ss")
                Case TagFormatStyle.StandardLongDateAndTime
                    ' These two styles follow the current culture's date and time patterns, unlike
                    ' the fixed patterns above.
                    retVal = TimeToFormat.ToLongDateString & " " & TimeToFormat.ToLongTimeString
                Case TagFormatStyle.StandardShortTimeAndDate
                    retVal = TimeToFormat.ToShortDateString & " " & TimeToFormat.ToShortTimeString
            End Select
            Return retVal
        End Function 'FormatTagTime
#End Region

        ''' <summary>
        ''' Returns the Base64 text of a SHA-256 hash over the UTF-8 password bytes followed by the
        ''' UTF-8 username bytes, so the same password gives different results for different
        ''' usernames.
        ''' </summary>
        Public Function EncryptPassword(ByVal Username As String, ByVal UserPassword As String)
            Dim retVal As String = ""

            Dim sha2 As HashAlgorithm = New SHA256Managed()

            Dim PasswordAsByteArray() As Byte = Encoding.UTF8.GetBytes(UserPassword)
            Dim PasswordHash() As Byte = sha2.ComputeHash(PasswordAsByteArray)
            Dim UserNameAsByteArray() As Byte = Encoding.UTF8.GetBytes(Username)
            ' The buffer holds both inputs back to back; with a 3-byte password and a 4-byte
            ' username it is 7 bytes long, and the username starts at index 3.
            Dim PasswordUsernameCombined() As Byte = New Byte(PasswordAsByteArray.Length + UserNameAsByteArray.Length - 1) {}
            For i As Integer = 0 To PasswordAsByteArray.Length - 1
                PasswordUsernameCombined(i) = PasswordAsByteArray(i)
            Next
            For i As Integer = 0 To UserNameAsByteArray.Length - 1
                PasswordUsernameCombined(PasswordAsByteArray.Length + i) = UserNameAsByteArray(i)
            Next
            Dim PasswordUserNameHash() As Byte = sha2.ComputeHash(PasswordUsernameCombined)
            ' A 32-byte SHA-256 digest always encodes to a 44-character Base64 string.
            retVal = Convert.ToBase64String(PasswordUserNameHash)
            Return retVal

        End Function

    End Class
End Namespace
