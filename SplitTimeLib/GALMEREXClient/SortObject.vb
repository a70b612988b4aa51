' Builds a sort setting from a string of "%"-separated items such as "D:500m%C:ALL%S:lasttofirst".
' The first letter of each item chooses the field (D distance, C category, A affiliation, S
' order), and the text after the first ":" is its value. A value of "ALL", in any case, sets the
' matching *All flag; for the example this gives Distance "500m", CatagoryAll True and SortOrder
' LastToFirst. Fields with no item keep their defaults: Nothing for the strings, False for the
' flags, and FirstToLast for the order.
Namespace GALMEREXClient
Public Class SortObject

    Private _Distance As String
    Private _DistanceAll As Boolean

    Private _Catagory As String
    Private _CatagoryAll As Boolean

    Private _Affiliation As String
    Private _AffiliationAll As Boolean

    Private _SortOrder As SortOrder = SortOrder.FirstToLast

    Private _OriginalString As String


    Property Distance As String
        Set(ByVal value As String)
            _Distance = value
        End Set

        Get
            Return _Distance
        End Get
    End Property

    Property DistanceAll As Boolean
        Set(ByVal value As Boolean)
            _DistanceAll = value
        End Set

        Get
            Return _DistanceAll
        End Get
    End Property

    Property Catagory As String
        Set(ByVal value As String)
            _Catagory = value
        End Set

        Get
            Return _Catagory
        End Get
    End Property

    Property CatagoryAll As Boolean
        Set(ByVal value As Boolean)
            _CatagoryAll = value
        End Set

        Get
            Return _CatagoryAll
        End Get
    End Property

    Property Affiliation As String
        Set(ByVal value As String)
            _Affiliation = value
        End Set

        Get
            Return _Affiliation
        End Get
    End Property

    Property AffiliationAll As Boolean
        Set(ByVal value As Boolean)
            _AffiliationAll = value
        End Set

        Get
            Return _AffiliationAll
        End Get
    End Property

    Property SortOrder As SortOrder
        Set(ByVal value As SortOrder)
            _SortOrder = value
        End Set

        Get
            Return _SortOrder
        End Get
    End Property

    Property OriginalString As String
        Set(ByVal value As String)
            _OriginalString = value
        End Set

        Get
            Return _OriginalString
        End Get
    End Property

    Public Sub New(ByVal StringToParse As String)

        ' A Nothing input makes Split throw here, and the exception is not caught.
        Dim allItems() As String = StringToParse.Split("%")

        For Each tmpStr In allItems

            ' The letter match is case-sensitive, so "d:500m" is ignored; if a letter occurs
            ' twice, the later item wins.
            Dim HeaderLetter As String = Mid(tmpStr, 1, 1)

            Select Case HeaderLetter

                Case "D"

                    Dim DistName As String = ""
                    Dim args() As String = tmpStr.Split(":")
                    Try
                        ' An item with no ":" leaves the value empty; anything after a second ":"
                        ' is dropped, so "D:a:b" gives "a".
                        DistName = args(1)
                    Catch ex As Exception

                    End Try

                    Me.Distance = DistName

                    If DistName.ToUpper = "ALL" Then
                        Me.DistanceAll = True
                    Else
                        Me.DistanceAll = False
                    End If

                Case "C"
                    Dim CatName As String = ""
                    Dim args() As String = tmpStr.Split(":")
                    Try
                        CatName = args(1)
                    Catch ex As Exception

                    End Try

                    Me.Catagory = CatName

                    If CatName.ToUpper = "ALL" Then
                        Me.CatagoryAll = True
                    Else
                        Me.CatagoryAll = False
                    End If

                Case "A"
                    Dim AffName As String = ""
                    Dim args() As String = tmpStr.Split(":")
                    Try
                        AffName = args(1)
                    Catch ex As Exception

                    End Try

                    Me.Affiliation = AffName

                    If AffName.ToUpper = "ALL" Then
                        Me.AffiliationAll = True
                    Else
                        Me.AffiliationAll = False
                    End If

                Case "S"
                    Dim SOrder As String = ""
                    Dim args() As String = tmpStr.Split(":")
                    Try
                        SOrder = args(1)
                    Catch ex As Exception

                    End Try

                    ' Only "LASTTOFIRST", in any case, reverses the order; any other text,
                    ' including an empty one, gives FirstToLast.
                    If SOrder.ToUpper = "LASTTOFIRST" Then
                        Me.SortOrder = SortOrder.LastToFirst
                    Else
                        Me.SortOrder = SortOrder.FirstToLast
                    End If
            End Select

        Next

        ' Keeps the unparsed input, including items this constructor ignores.
        Me.OriginalString = StringToParse

    End Sub

End Class
End Namespace
