' Code-behind for a window that binds the reader state object passed to DoInit as its data
' context.
Imports PassingsFileLibrary

Public Class frmXMLStationPopOut
    Property MyData As mXMLReaderStateObject

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)


    End Sub

    Public Sub DoInit(ByVal DF As mXMLReaderStateObject)

        MyData = DF

        Me.DataContext = MyData

    End Sub


End Class
