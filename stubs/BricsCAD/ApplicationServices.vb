' Stand-in for the BricsCAD host: the part of Bricscad.ApplicationServices that the plug-in calls.
' The host has one open drawing.
Namespace Bricscad.ApplicationServices
    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        Public Shared Function ShowModalDialog(form As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
            Return form.ShowDialog()
        End Function
    End Class

    Public Class DocumentCollection
        Public ReadOnly Property MdiActiveDocument As New Document
    End Class

    Public Class Document
        Public ReadOnly Property Database As New Teigha.DatabaseServices.Database
        Public ReadOnly Property Editor As Bricscad.EditorInput.Editor

        Public Sub New()
            Editor = New Bricscad.EditorInput.Editor(Database)
        End Sub
    End Class
End Namespace
