Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices

Namespace Global.TORTERIO.TORTERIOTools

    Public Class TORTERIOMessaging

        Public Enum MsgTypes
            All
        End Enum

        ''' <summary>Writes Message, and the message of ex when one is given, to the active drawing's command line.</summary>
        Public Shared Sub MessageAdd2(ByVal Message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal MsgType As MsgTypes = MsgTypes.All, Optional ByVal ShowMessageBox As Boolean = False, Optional ByVal Sender As Object = Nothing)
            If ex IsNot Nothing Then
                Message &= " (" & ex.Message & ")"
            End If
            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(Message, True, False, True)
        End Sub

    End Class

End Namespace

Namespace Global.TORTERIO.TORTERIOAcadConn

    Public Class TORTERIOAcConn

        ''' <summary>Writes Message to the command line of the active drawing.</summary>
        Public Shared Sub AcSendMessage(ByVal Message As String, ByVal NewLineBefore As Boolean, ByVal ShowMessageBox As Boolean, ByVal NewLineAfter As Boolean)
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(If(NewLineBefore, vbLf, "") & Message & If(NewLineAfter, vbLf, ""))
        End Sub

    End Class

    Public Class TORTERIOAcTools

        ''' <summary>
        ''' The block references in the model space of Ed's drawing whose block (a dynamic block by
        ''' its own name) and layer match one of the comma-separated patterns of BlockNames and
        ''' LayerNames ('?' and '*' as wildcards, case ignored).
        ''' </summary>
        Public Shared Function getSelectionSet_ByDynamicBlockNames(ByVal Ed As Editor, ByVal TrAct As Transaction, ByVal BlockNames As String, ByVal LayerNames As String, ByVal ModelSpaceOnly As Boolean, ByVal SelectOnScreen As Boolean, ByVal SelectPrompt As String) As ObjectIdCollection
            Dim oIds As New ObjectIdCollection
            Dim oBlocks As BlockTable = TrAct.GetObject(Ed.Document.Database.BlockTableId, OpenMode.ForRead)
            Dim oModelSpace As BlockTableRecord = TrAct.GetObject(oBlocks(BlockTableRecord.ModelSpace), OpenMode.ForRead)
            For Each oId As ObjectId In oModelSpace
                Dim oBlockRef As BlockReference = TryCast(TrAct.GetObject(oId, OpenMode.ForRead), BlockReference)
                If oBlockRef Is Nothing Then
                    Continue For
                End If
                Dim oBlock As BlockTableRecord = TrAct.GetObject(oBlockRef.DynamicBlockTableRecord, OpenMode.ForRead)
                If MatchesAny(oBlock.Name, BlockNames) AndAlso MatchesAny(oBlockRef.Layer, LayerNames) Then
                    oIds.Add(oId)
                End If
            Next
            Return oIds
        End Function

        Private Shared Function MatchesAny(ByVal Name As String, ByVal Patterns As String) As Boolean
            Return Patterns.Split(","c).Any(Function(sPattern) Name.ToUpper Like sPattern.Trim.ToUpper)
        End Function

    End Class

End Namespace
