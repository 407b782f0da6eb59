''' <summary>
''' The CONVUTMGEO command that BricsCAD runs. It shows FormCONVUTMGEO and, each time the form
''' closes, acts on the XTIPO it leaves: 1 selects a point of the drawing, 2 indicates a point, 3
''' marks the computed point XUTMX/XUTMY. It shows the form again until XTIPO is 0 (S A I R).
''' </summary>
Public Class CommandCONVUTMGEO

    <Bricscad.Runtime.CommandMethod("CONVUTMGEO")>
    Public Sub CONVUTMGEO()
        Dim DOC As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument

        ' Both forms' LE_VAR_REGX open MICREG and throw when it is missing.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ModuleCONVUTMGEO.MICREG).Close()
        Do
            Bricscad.ApplicationServices.Application.ShowModalDialog(New FormCONVUTMGEO)

            If ModuleCONVUTMGEO.XTIPO = 1 Then
                Dim RESENT = DOC.Editor.GetEntity(vbLf & "Selecione o ponto UTM: ")
                If RESENT.Status = Bricscad.EditorInput.PromptStatus.OK Then
                    Using TR = DOC.Database.TransactionManager.StartTransaction()
                        Dim PT As Teigha.DatabaseServices.DBPoint = TR.GetObject(RESENT.ObjectId, Teigha.DatabaseServices.OpenMode.ForRead)
                        GR_PONTO(PT.Position)
                    End Using
                End If
            End If

            If ModuleCONVUTMGEO.XTIPO = 2 Then
                Dim RESPT = DOC.Editor.GetPoint(vbLf & "Indique o ponto UTM: ")
                If RESPT.Status = Bricscad.EditorInput.PromptStatus.OK Then GR_PONTO(RESPT.Value)
            End If

            If ModuleCONVUTMGEO.XTIPO = 3 Then
                Using TR = DOC.Database.TransactionManager.StartTransaction()
                    Dim ESPACO As Teigha.DatabaseServices.BlockTableRecord = TR.GetObject(DOC.Database.CurrentSpaceId, Teigha.DatabaseServices.OpenMode.ForWrite)
                    Dim PT As New Teigha.DatabaseServices.DBPoint(New Teigha.Geometry.Point3d(Val(ModuleCONVUTMGEO.XUTMX), Val(ModuleCONVUTMGEO.XUTMY), 0))
                    ESPACO.AppendEntity(PT)
                    TR.AddNewlyCreatedDBObject(PT, True)
                    TR.Commit()
                End Using
            End If
        Loop Until ModuleCONVUTMGEO.XTIPO = 0
    End Sub

    ''' <summary>
    ''' Hands the picked point to the next FormCONVUTMGEO_Load, which shows XUTMX/XUTMY when XTIPO
    ''' is 1 or 2.
    ''' </summary>
    Private Sub GR_PONTO(PONTO As Teigha.Geometry.Point3d)
        ModuleCONVUTMGEO.XUTMX = Format(PONTO.X, "0.000")
        ModuleCONVUTMGEO.XUTMY = Format(PONTO.Y, "0.000")
        ModuleCONVUTMGEO.K_MICREG = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(ModuleCONVUTMGEO.MICREG, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        ModuleCONVUTMGEO.K_MICREG.SetValue("VXUTMX", ModuleCONVUTMGEO.XUTMX, Microsoft.Win32.RegistryValueKind.String)
        ModuleCONVUTMGEO.K_MICREG.SetValue("VXUTMY", ModuleCONVUTMGEO.XUTMY, Microsoft.Win32.RegistryValueKind.String)
        ModuleCONVUTMGEO.K_MICREG.Close()
    End Sub
End Class
