Imports SplitTimeLib.Common

Namespace SplitTimeLibTests
    Public Class ToolbagTests

        ''' <summary>
        ''' Base time 14:07:09.700. HHMMSSDD shows hundredths, ".70". HHMMSS drops the fraction,
        ''' giving 09. IAAFRules rounds any fraction up, so 9.700 becomes 10, while 9.000 (with -700
        ''' ms) stays 09.
        ''' </summary>
        <Theory>
        <InlineData(TagFormatStyle.HHMMSSDD, 0, "14:07:09.70")>
        <InlineData(TagFormatStyle.HHMMSS, 0, "14:07:09")>
        <InlineData(TagFormatStyle.IAAFRules, 0, "14:07:10")>
        <InlineData(TagFormatStyle.IAAFRules, -700, "14:07:09")>
        Public Sub FormatTagTimeStyles(ByVal style As TagFormatStyle, ByVal addMs As Integer, ByVal expected As String)
            Dim t As Date = New Date(2024, 4, 21, 14, 7, 9, 700).AddMilliseconds(addMs)
            Assert.Equal(expected, New Toolbag().FormatTagTime(t, style))
        End Sub

        <Fact>
        Public Sub Make3PadsToThreeDigits()
            ' Make3 left-pads with zeros to three digits.
            Assert.Equal("005", New Toolbag().Make3("5"))
        End Sub

        <Fact>
        Public Sub EncryptPasswordDependsOnUserName()
            ' The same password must encrypt differently for different user names.
            Assert.NotEqual(New Toolbag().EncryptPassword("ann", "pw"), New Toolbag().EncryptPassword("bob", "pw"))
        End Sub

    End Class
End Namespace
