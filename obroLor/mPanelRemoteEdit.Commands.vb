' Nested command objects, each of which keeps the mPanelRemoteEdit passed to its constructor and
' forwards Execute to one method on that panel. CanExecute reads the panel's live selection state
' on every call, so the panel's properties are the only state the commands share. Most commands
' are gated on SelectedEvent, some also on SelectedStation or SelectedReader. The three config
' commands have no gate, and the contestant upload also checks isCurrentEvent and isUploading.
' Execute does not repeat the CanExecute test, so calling it directly skips the gate.
Partial Public Class mPanelRemoteEdit
    Inherits mBase


    ''' <summary>
    ''' Enabled only while the panel has a SelectedEvent. Execute hands off to UploadEventImage
    ''' without checking anything further.
    ''' </summary>
    Public Class DoUploadEventImageCommand
        Inherits mBaseCommand
        ''' <summary>
        ''' The panel that gates this command and runs its action. It is set once by the constructor
        ''' and must be non-null before CanExecute runs, because CanExecute dereferences it without
        ''' a check.
        ''' </summary>
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        ''' <summary>
        ''' Returns True exactly when SelectedEvent is set. The If/Else is equivalent to returning
        ''' that comparison directly.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.SelectedEvent IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.UploadEventImage()
        End Sub
    End Class
    ''' <summary>
    ''' Has the same gate as the upload command, a SelectedEvent, but Execute calls
    ''' GetDisplayEventImage instead.
    ''' </summary>
    Public Class DoDownloadImageCommand
        Inherits mBaseCommand
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.SelectedEvent IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.GetDisplayEventImage()
        End Sub
    End Class
    ''' <summary>
    ''' Needs a selected event, as the two image commands do, and that event's PageURL.
    ''' </summary>
    Public Class DoOpenWebPageCommand
        Inherits mBaseCommand
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' AndAlso short-circuits, so PageURL is read only after SelectedEvent is known to be
            ' non-null. An event whose PageURL fails isNothingOrEmptyString keeps the command
            ' disabled.
            If MyData.SelectedEvent IsNot Nothing AndAlso Not isNothingOrEmptyString(MyData.SelectedEvent.PageURL) Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.OpenWebPage()
        End Sub
    End Class
    ''' <summary>
    ''' Gated on SelectedStation and SelectedEvent; Execute calls DeleteStation.
    ''' </summary>
    Public Class DoDeleteStationCommand
        Inherits mBaseCommand
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Either selection missing disables the command. For example, a station selected with
            ' no event selected returns False.
            If MyData.SelectedStation IsNot Nothing AndAlso MyData.SelectedEvent IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DeleteStation()
        End Sub
    End Class

    ''' <summary>
    ''' Delete and save both need a SelectedReader and a SelectedEvent; add needs only the event.
    ''' </summary>
    Public Class DoDeleteReaderCommand
        Inherits mBaseCommand
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.SelectedReader IsNot Nothing AndAlso MyData.SelectedEvent IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DeleteReader()
        End Sub
    End Class
    Public Class DoSaveReaderCommand
        Inherits mBaseCommand
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.SelectedReader IsNot Nothing AndAlso MyData.SelectedEvent IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.SaveReader()
        End Sub
    End Class
    ''' <summary>
    ''' Enabled while an event is selected: unlike delete and save, no SelectedReader is needed.
    ''' </summary>
    Public Class DoAddReaderCommand
        Inherits mBaseCommand
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Same SelectedEvent gate, written as a direct Boolean return rather than If/Else.
            Return MyData.SelectedEvent IsNot Nothing
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.AddReader()
        End Sub
    End Class

    ''' <summary>
    ''' Has no gate, because CanExecute always returns True. The command stays enabled even when no
    ''' event, station or reader is selected, and adds no precondition of its own before
    ''' DownloadConfigFromWeb.
    ''' </summary>
    Public Class DoDownloadConfigCommand
        Inherits mBaseCommand
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DownloadConfigFromWeb()
        End Sub
    End Class
    ''' <summary>
    ''' Like the download command, it is always enabled and forwards straight to UploadConfigToWeb.
    ''' </summary>
    Public Class DoUploadConfigcommand
        Inherits mBaseCommand
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.UploadConfigToWeb()
        End Sub

    End Class

    ''' <summary>
    ''' Always enabled, with no confirmation or selection check before ClearConfig runs.
    ''' </summary>
    Public Class DoClearConfigCommand
        Inherits mBaseCommand
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.ClearConfig()
        End Sub
    End Class

    ''' <summary>
    ''' Gated on SelectedStation alone. Unlike the delete-station command, it does not also require
    ''' a SelectedEvent.
    ''' </summary>
    Public Class AddRemoteStationCommand
        Inherits mBaseCommand

        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.SelectedStation Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.AddStationToConfig()
        End Sub
    End Class

    ''' <summary>
    ''' Enabled only for a selected event that is the current event, and only while no upload is
    ''' running.
    ''' </summary>
    Public Class DoUploadContestantsCommand
        Inherits mBaseCommand
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' res starts True and each failing test clears it. For example, a current event with
            ' isUploading True gives False, as does any non-current event.
            Dim res As Boolean = True
            If MyData.SelectedEvent Is Nothing Then
                res = False
            ElseIf Not MyData.SelectedEvent.isCurrentEvent Then
                res = False
            End If
            ' Tested after the event checks and separately from them, so a running upload disables
            ' the command whatever the selection is.
            If MyData.isUploading Then res = False
            Return res
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.UploadContestantsToWeb()
        End Sub
    End Class

    ''' <summary>
    ''' The reverse of the contestant-upload gate: it needs a selected event that is not already the
    ''' current one.
    ''' </summary>
    Public Class DoSetActiveCommand
        Inherits mBaseCommand
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Dim res As Boolean = True
            If MyData.SelectedEvent Is Nothing Then
                res = False
            ElseIf MyData.SelectedEvent.isCurrentEvent Then
                res = False
            End If
            Return res
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.SetCurrentActive()
        End Sub
    End Class
    ''' <summary>
    ''' Needs only a SelectedEvent. Execute calls SaveNewEvent.
    ''' </summary>
    Public Class DoSaveEventCommand
        Inherits mBaseCommand
        Public Property MyData As mPanelRemoteEdit
        Public Sub New(ByVal sVM As mPanelRemoteEdit)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Dim res As Boolean = True
            If MyData.SelectedEvent Is Nothing Then
                res = False
            End If
            Return res
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.SaveNewEvent()
        End Sub
    End Class
End Class
