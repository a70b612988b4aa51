Imports System.IO

Namespace Validator
''' <summary>
''' Writes and reads KeyFile.enc, which holds the machine name and software key hidden among random
''' filler characters. EncodeFile produces the file. DecodeFile parses it and sets SystemLicensed by
''' comparing the stored values with this machine and with SoftwareKey.
''' </summary>
Public Class SecurityEncoder
    Private _FolderName As String = ""
    Public Property FolderName() As String
        Get
            Return _FolderName
        End Get
        Set(value As String)
            _FolderName = value
        End Set
    End Property

    Private _SoftwareKey As String
    Public Property SoftwareKey() As String
        Get
            Return _SoftwareKey
        End Get
        Set(value As String)
            _SoftwareKey = value
        End Set
    End Property

    Private _ComputerName As String
    Public Property ComputerName() As String
        Get
            Return _ComputerName
        End Get
        Set(value As String)
            _ComputerName = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the key parsed out of the file by DecodeFile. While it is "EVALUATION" or empty,
    ''' DecodeFile never sets SystemLicensed to True.
    ''' </summary>
    Private _ReadSoftwareKey As String = "EVALUATION"
    Public Property ReadSoftwareKey() As String
        Get
            Return _ReadSoftwareKey
        End Get
        Set(value As String)
            _ReadSoftwareKey = value
        End Set
    End Property

    Private _SystemLicensed As Boolean = False
    Public Property SystemLicensed() As Boolean
        Get
            Return _SystemLicensed
        End Get
        Set(value As Boolean)
            _SystemLicensed = value
        End Set
    End Property


    ''' <summary>
    ''' Does nothing and returns False when FolderName is empty. Any existing key file is deleted
    ''' first. The new file is written from the Finally block even if encoding threw, so a partial
    ''' payload still gets the end marker and padding.
    ''' </summary>
    Public Function EncodeFile() As Boolean
        Dim bSavedSuccess As Boolean = False

        If Not FolderName = "" Then
            'User has given a folder name
            If Not Right(FolderName, 1) = "\" Then
                ' This changes the public FolderName itself, so later reads see the trailing
                ' separator.
                FolderName = FolderName & "\"
            End If

            Try
                ' Resetting the attributes before Kill lets a read-only file be deleted. Any
                ' failure here is swallowed, and the write below still goes ahead.
                If File.Exists(FolderName & "KeyFile.enc") Then
                    'Only meant to write once, so get rid of it
                    SetAttr(FolderName & "KeyFile.enc", Microsoft.VisualBasic.FileAttribute.Normal)
                    Kill(FolderName & "KeyFile.enc")
                End If
            Catch ex As Exception

            End Try

            Dim strName As String
            Dim strOutput As String = ""
            Try
                If _SoftwareKey = "" Then
                    ' An empty key is stored as "EVALUATION", which DecodeFile treats as
                    ' unlicensed.
                    _SoftwareKey = "EVALUATION"
                End If

                ' The comma is the separator FillUserInfoFromKey splits on when the file is read
                ' back.
                strName = Environment.MachineName & "," & _SoftwareKey

                'pad the output with random code

                strOutput = ""

                ' Each payload character becomes 25 filler characters followed by the shifted
                ' character. For "AB" that is 25 filler, "C", 25 filler, "D", so each input
                ' character takes 26 output characters.
                Do While Len(strName) > 0
                    'Add stuff
                    strOutput = strOutput & Stuffit(25)
                    'Add next char of name
                    strOutput = strOutput & EncodeChar(Mid(strName, 1, 1))
                    'Remove next char
                    strName = Mid(strName, 2)
                Loop
            Catch ex As Exception

            Finally
                'Whatever happens, write the file

                'Add stuff...
                strOutput = strOutput & "#@$*)"

                'pad out the remainder
                If Len(strOutput) < 4096 Then
                    ' For a 20-character payload, 20*26 + 5 = 525 characters are written before
                    ' this point, so 3571 filler characters bring the total to 4096.
                    strOutput = strOutput & Stuffit(4096 - Len(strOutput))
                End If


                bSavedSuccess = WriteKey(FolderName & "KeyFile.enc", strOutput)
            End Try

        End If

        Return bSavedSuccess
    End Function

    ''' <summary>
    ''' Strips the end marker and everything after it, then takes every 26th character and unshifts
    ''' it. Exceptions are swallowed, and a missing file is skipped; in both cases SystemLicensed
    ''' keeps its previous value.
    ''' </summary>
    Public Function DecodeFile() As Boolean
        Dim bFileRead As Boolean = False

        Dim strFilename As String
        ' Adding "\" and then collapsing doubled backslashes makes "C:\Keys" and "C:\Keys\" both
        ' resolve to "C:\Keys\KeyFile.enc".
        strFilename = Replace(FolderName & "\KeyFile.enc", "\\", "\", , , Microsoft.VisualBasic.CompareMethod.Text)

        If File.Exists(strFilename) Then
            Try

                Dim albumReader As StreamReader = New StreamReader(strFilename)
                Dim strInput As String = albumReader.ReadToEnd
                albumReader.Close()


                ' Remove the 'self-check'
                strInput = Mid(strInput, 1, InStr(strInput, "#@$*)", CompareMethod.Text) - 1)

                'Decode the filename...
                Dim strFile As String = ""
                ' If the file had no end marker, InStr returned 0 above and Mid with length -1
                ' threw, so control is already in the Catch. Otherwise the loop mirrors the
                ' encoding: skip 25 filler characters, then unshift one.
                While Len(strInput) > 0
                    'Remove stuffing
                    strInput = Mid(strInput, 1 + 25)
                    'Add next char of name
                    strFile = strFile & DecodeChar(Mid(strInput, 1, 1))
                    'Remove next char
                    strInput = Mid(strInput, 2)
                End While

                ' Overwrites ComputerName and ReadSoftwareKey with the values stored in the file.
                FillUserInfoFromKey(strFile)

                'Check if this is valid for this machine
                If ComputerName = Environment.MachineName And Not ReadSoftwareKey = "EVALUATION" And Not ReadSoftwareKey = "" Then
                    ' The file passes only when its machine name is this machine, its key is
                    ' neither empty nor "EVALUATION", and that key equals the SoftwareKey the
                    ' caller set beforehand.
                    If SoftwareKey = ReadSoftwareKey Then
                        'all four match so true
                        _SystemLicensed = True

                    Else
                        _SystemLicensed = False
                    End If
                Else
                    _SystemLicensed = False
                End If

            Catch ex As Exception

            End Try
        End If

        Return bFileRead
    End Function

    ''' <summary>
    ''' Splits at the first comma, so "PC1,AB,C" gives ComputerName "PC1" and ReadSoftwareKey
    ''' "AB,C". Without a comma, Mid gets length -1 and throws, and DecodeFile's Catch absorbs it.
    ''' </summary>
    Private Sub FillUserInfoFromKey(ByVal strInput As String)
        Dim strName As String

        'Set the input input string
        strName = strInput

        'Get the rest of the pieces
        _ComputerName = Mid(strName, 1, InStr(strName, ",", CompareMethod.Text) - 1)
        strName = Mid(strName, InStr(strName, ",", CompareMethod.Text) + 1)
        ReadSoftwareKey = strName
    End Sub

    Private Function WriteKey(ByVal strFileName As String, ByVal strKey As String) As Boolean
        Dim bSavedSuccess As Boolean = False
        Try

            Dim albumWriter As StreamWriter = File.CreateText(strFileName)


            albumWriter.Write(strKey)


            albumWriter.Close()

        Catch ex As Exception

        Finally
            bSavedSuccess = True
        End Try

        Return bSavedSuccess
    End Function

    ''' <summary>
    ''' Builds iNoStuffs characters, each between Chr(33) and Chr(125) because Rnd is in [0,1). The
    ''' string restarts from empty whenever the end marker appears in it, so one filler block never
    ''' contains the marker. Zero or a negative count returns "".
    ''' </summary>
    Private Function Stuffit(ByVal iNoStuffs As Integer) As String
        Dim strStuff As String
        strStuff = ""
        While Len(strStuff) < iNoStuffs
            strStuff = strStuff & Chr(Int((93) * Rnd() + 33))
            If InStr(strStuff, "#@$*)") Then
                strStuff = ""
            End If

        End While
        Return strStuff
    End Function

    ''' <summary>
    ''' Shifts the character code up by 2, so "A" (65) becomes "C" (67); DecodeChar subtracts 2.
    ''' </summary>
    Private Function EncodeChar(ByVal strChar As String) As String

        Return Chr(Asc(strChar) + 2)
    End Function

    Private Function DecodeChar(ByVal strChar As String) As String

        Return Chr(Asc(strChar) - 2)
    End Function
End Class
End Namespace
