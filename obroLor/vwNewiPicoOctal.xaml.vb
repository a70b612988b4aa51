' Empty code-behind for the view; it adds no members or event handlers of its own.
Imports System.Windows.Controls
Public Class vwNewiPicoOctal

End Class
