' Shows the expiry notice once per count in DDNT, always on top; a count of zero shows nothing and
' values above 255 make CByte throw.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Public Class FormDTH000

    Private Sub FormDTH000_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        TopMost = True
        For I As Byte = 1 To CByte(DDNT)
            MsgBox(I & " >>> " & DDNT & " / 30 DIAS DE AVALIAÇÃO EXPIRADO!")
        Next
    End Sub

End Class
