Partial Class mXMLCheckpointObject

    ''' <summary>
    ''' Adds a copy of the reader given as parameter, or else of the settings' selected reader.
    ''' </summary>
    Public Class DoXMLAddReaderCommand
        Inherits mBaseCommand
        Public Property MyData() As mXMLCheckpointObject
        Public Sub New(sVM As mXMLCheckpointObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If TypeOf parameter Is mXMLReaderObject Then Return True
            Return MyData.MyParent IsNot Nothing AndAlso MyData.MyParent.XMLSelectedReader IsNot Nothing
        End Function
        Public Overrides Sub Execute(parameter As Object)
            Dim rdr As mXMLReaderObject = TryCast(parameter, mXMLReaderObject)
            If rdr Is Nothing Then rdr = MyData.MyParent.XMLSelectedReader
            If rdr IsNot Nothing Then MyData.Readers.Add(rdr.Clone)
        End Sub
    End Class

End Class
