' Adds an AutoCAD command that lets the user pick a Civil alignment and prints, for each of its
' station label groups, the label type, station range and label style name. Loading the assembly
' prints a message, and the command only reads objects without committing its transaction.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
'import third pary civil dlls
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Autodesk.Civil.Land.DatabaseServices

Public Class Commands

    Implements IExtensionApplication

    Public Sub Initialize() Implements IExtensionApplication.Initialize

        Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf & "Loading " & My.Application.Info.AssemblyName)

    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate

    End Sub

    <CommandMethod("GetAlignmentStationLabelStyles")> _
    Public Sub cmdGetStationLabelStyles()

        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim entOps As New PromptEntityOptions(vbLf & "Select alignment object or <exit>: ")
        With entOps
            ' Pressing Enter gives a non-OK status, which ends the command at the status check
            ' below.
            .AllowNone = True
            .AllowObjectOnLockedLayer = True
            .SetRejectMessage(vbLf & "Object selected is not an aligment")
            ' True limits picks to the exact Alignment class, and the reject message is set first
            ' because the API requires it before allowed classes are added.
            .AddAllowedClass(GetType(Alignment), True)
        End With
        Dim entRes As PromptEntityResult = ed.GetEntity(entOps)

        If entRes.Status <> PromptStatus.OK Then Exit Sub

        Dim db As Database = HostApplicationServices.WorkingDatabase
        Using tr As Transaction = db.TransactionManager.StartTransaction

            Try
                Dim aln As Alignment = tr.GetObject(entRes.ObjectId, OpenMode.ForRead)

                Dim slblGroupIds As ObjectIdCollection = aln.GetLabelGroupIds
                For Each slgid As ObjectId In slblGroupIds
                    Dim slg As Autodesk.AutoCAD.DatabaseServices.DBObject = tr.GetObject(slgid, OpenMode.ForRead)
                    ' An alignment holds several kinds of label groups, and only station label
                    ' groups are reported.
                    If TypeOf slg Is AlignmentStationLabelGroup Then
                        Dim labelGrp As AlignmentStationLabelGroup = slg
                        Dim style As LabelStyle = tr.GetObject(labelGrp.StyleId, OpenMode.ForRead)
                        ' Range stations are formatted with the alignment's station equations
                        ' applied.
                        ed.WriteMessage(vbLf & labelGrp.LabelType.ToString & " From Station: " & aln.GetStationStringWithEquations(labelGrp.RangeStart) & _
                                        " to Station: " & aln.GetStationStringWithEquations(labelGrp.RangeEnd) & _
                                        " | Style is " & style.Name)
                    End If
                Next
            Catch
            End Try
        End Using
    End Sub

End Class
