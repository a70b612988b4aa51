Option Explicit On
Option Strict On
Option Infer On

Imports DalleNix
Imports DalleNix.commands_data
Imports DalleNix.Database

Partial Public Class vmImport
    Inherits mBase

#Region "commands"
    ''' <summary>
    ''' Command object that hands execution to the view model passed in at construction; it keeps no
    ''' state beyond that reference and ignores the command parameter.
    ''' </summary>
    Public Class DoImportCommand
        Inherits mBaseCommand
        Public Property MyData() As vmImport
        Public Sub New(sVM As vmImport)
            ' The view model must be supplied here, because Execute dereferences MyData with no
            ' null check.
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Always enabled, even before a file has been opened; any such check lies in
            ' DoImportExecute.
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoImportExecute()
        End Sub
    End Class

    ''' <summary>
    ''' Opening a file is likewise always enabled and delegates to DoOpenFileExecute on the same
    ''' view model instance.
    ''' </summary>
    Public Class DoOpenFileCommand
        Inherits mBaseCommand
        Public Property MyData() As vmImport
        Public Sub New(sVM As vmImport)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoOpenFileExecute()
        End Sub
    End Class

#End Region

End Class
