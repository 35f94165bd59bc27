' Lets the user open a package file and then export each export-table entry whose class name is
' "SkeletalMesh" into a chosen folder. btnOpen_Click stores the loaded package in the form-level
' pkg field, and btnExportAll_Click reads it, so the export button does nothing until a package
' has been opened.
Imports UPLib
Imports System.IO
Public Class Form1
    Dim pkg As UPLib.PackageClasses.Package
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        If OpenDlg.ShowDialog = DialogResult.OK Then
            pkg = New UPLib.PackageClasses.Package(OpenDlg.FileName)
        End If
    End Sub

    Private Sub btnExportAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportAll.Click
        Dim Path As String
        If pkg Is Nothing Then Exit Sub
        If FolderDlg.ShowDialog = DialogResult.OK Then
            Path = FolderDlg.SelectedPath
            Me.ExportProgressBar.Value = 0
            ' Maximum is the count of SkeletalMesh entries, so the one-step increment per saved
            ' mesh ends exactly at Maximum; with 3 meshes the bar goes 0, 1, 2, 3.
            Me.ExportProgressBar.Maximum = pkg.ExportTable.FindAll(Function(x) x.ClassNameStr = "SkeletalMesh").Count
            For n As Integer = 0 To pkg.ExportTable.Count - 1
                Dim exp As PackageClasses.ExportTableItem = pkg.ExportTable(n)
                If exp.ClassNameStr = "SkeletalMesh" Then
                    Dim skelemesh As New SkeletalMesh(exp)
                    skelemesh.Save(Path)
                    ExportProgressBar.Value = ExportProgressBar.Value + 1
                    ExportProgressBar.Refresh()
                End If
            Next
            ' Resets the bar after the loop so the next export starts from zero.
            Me.ExportProgressBar.Value = 0
            Me.SetStatus("")
            MsgBox("Finished.")
        End If
    End Sub
    Sub SetStatus(ByVal text As String)
        labStatus.Text = text
        labStatus.Refresh()
    End Sub
End Class
