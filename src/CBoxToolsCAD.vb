Imports Teigha.DatabaseServices

Namespace Global.CBoxToolsCAD

    Public Class CBoxConstants

        ''' <summary>The group name PLOT per language, indexed by CBoxBase.LanguageCodeAsInt (EN, DE).</summary>
        Public Shared ReadOnly CBoxGroupName_PLOT() As String = {"PLOT", "PLOTTEN"}

        ''' <summary>The characters that a name of a layer (or other named CAD object) may not hold.</summary>
        Public Const DisallowedCharForNAMES As String = "<>/\"":;?*|,=`"

    End Class

    Public Module CBoxToolsCADLayers

        ''' <summary>
        ''' The id of the layer LayerName (case ignored); a new layer of that name is added in TrAct
        ''' when there is none. ObjectId.Null when that fails.
        ''' </summary>
        Public Function createLayer(ByVal TrAct As Transaction, ByVal Db As Database, ByVal LayerName As String, ByVal SetCurrent As Boolean) As ObjectId
            Try
                Dim oLayers As LayerTable = TrAct.GetObject(Db.LayerTableId, OpenMode.ForWrite)
                If oLayers.Has(LayerName) Then
                    Return oLayers(LayerName)
                End If

                Dim oLayer As New LayerTableRecord With {.Name = LayerName}
                Dim oLayerId As ObjectId = oLayers.Add(oLayer)
                TrAct.AddNewlyCreatedDBObject(oLayer, True)
                Return oLayerId
            Catch ex As Exception
                Return ObjectId.Null
            End Try
        End Function

    End Module

End Namespace

Namespace Global.CBoxToolsCAD.CBoxTypeConverters

    ''' <summary>The "..." of a property grid row: picks the DWG file to create.</summary>
    Public Class FileSelectTypeEditor_DWG_CREATE
        Inherits System.Drawing.Design.UITypeEditor

        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return System.Drawing.Design.UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Using oDialog As New System.Windows.Forms.SaveFileDialog
                oDialog.Filter = "DWG (*.dwg)|*.dwg"
                oDialog.FileName = CStr(value)
                If oDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    Return oDialog.FileName
                End If
            End Using
            Return value
        End Function

    End Class

End Namespace
