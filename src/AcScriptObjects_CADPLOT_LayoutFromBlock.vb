' Builds one paper-space layout per matching block insertion in modelspace, each holding a locked
' viewport that frames the block at a chosen scale. executeFunction checks activation and hands
' off to createLayoutsFromBlocks, which runs three steps in order:
' myLayoutDef.getLayoutDefsFromBlocks measures and names the blocks, myPageSetup.getPageSetupDef
' finds the page setup, and createLayouts builds the layouts. Each step opens and releases its own
' document lock and transaction, so only names, sizes, points and ObjectIds are passed between
' them. Settings reach the private fields through the browsable properties below.
Imports System.ComponentModel
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports TBC = CBoxToolsCAD.CBoxConstants
Imports TORTERIOAcCon = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIOAcTls = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIOTls = TORTERIO.TORTERIOTools.TORTERIOMessaging

<Serializable()>
Public Class AcScriptObjects_CADPLOT_LayoutFromBlock
	Inherits CBoxBase


	Private pBlockNameFilter As String = ""
	Private pLayerNameFilter As String = ""
	''' <summary>
	''' Used both to size the viewport and as its custom scale; the ScaleFactor setter keeps it
	''' above zero.
	''' </summary>
	Private pScaleFactor As Double = 1.0
	''' <summary>
	''' Matched as a whole name, ignoring case, first against page setups and then against layout
	''' names; it is not trimmed.
	''' </summary>
	Private pPageSetupName As String = ""
	Private pLayoutNameFromAtt As String = ""
	''' <summary>
	''' Blank means the viewport goes on the drawing's current layer.
	''' </summary>
	Private pViewportLayer As String = ""

#Region "BASE PROPERTIES"
	Public Overrides ReadOnly Property AcScriptItemName As String
		Get
			' German text when the short language code starts with "DE" in any case, English
			' otherwise; every user-facing string in the class uses this same test.
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return "Layouts auf Basis von Blöcken in Modellbereich erstellen"
			Else
				Return "Layout creation based on blocks in modelspace"
			End If
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemDescription As String
		Get
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return AcScriptItemGroupName & ": " & vbCrLf & "Layouts auf Basis von Blöcken in Modellbereich erstellen"
			Else
				Return AcScriptItemGroupName & ": " & vbCrLf & "Layout creation based on blocks in modelspace"
			End If
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemGroupName As String
		Get
			Dim ItemName As String = "PLOT"
			' If the localized lookup throws for any reason, the literal "PLOT" set above is
			' returned.
			Try
				ItemName = TBC.CBoxGroupName_PLOT(CBoxBase.LanguageCodeAsInt)
			Catch ex As System.Exception
			End Try
			Return ItemName
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
		Get
			Return True
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
		Get
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return "Layouts auf Basis von Blöcken in Modellbereich erstellen"
			Else
				Return "Layout creation based on blocks in modelspace"
			End If
		End Get
	End Property
	Public Overrides Function AcScriptItemDescriptionsLong() As String
		Dim tmpTxt As String = ""
		If LanguageCodeShort.ToUpper.StartsWith("DE") Then
			tmpTxt = "Diese Funktion erstellt Layouts auf Basis von Blöcken im Modellbereich, ein automatisch eingesetztes Ansichtsfenster wird in der Größe des Blocks (* Skalierfaktor) erstellt."
			tmpTxt &= vbCrLf
			tmpTxt &= vbCrLf & "Blöcke im Modellbereich werden gefiltert über Blockname und Layer gesucht, die Abmessungen evaluiert, daraus Layouts mit diesen Abmessungen erstellt."
			tmpTxt &= vbCrLf & "Als Layoutname wird der Inhalt eines Attributs verwendet, das in den Eigenschaften anzugeben ist."
			tmpTxt &= vbCrLf
			tmpTxt &= vbCrLf & "Die Plot-Seiteneinrichtung kann von einer externen Datei importiert werden, oder es werden die aus der aktuellen DWG-Datei verwendet"
			tmpTxt &= vbCrLf & "Wenn der Name der Seiteneinrichtung-Vorgabe nicht angegeben ist oder mit Wildchar mehrere Seiteneinrichtungen angesprochen wären, wird das kleinst-mögliche verwendet."
		Else
			tmpTxt = "This function creates layouts based on block-insertion in modelspace, a viewport will be created in the size according to the block-extents (* scalefactor)."
			tmpTxt &= vbCrLf
			tmpTxt &= vbCrLf & "Blocks in modelspace are selected by filter (blockname as well as layername) and for each of these blocks a layout will be created, with the corresponding size of the block."
			tmpTxt &= vbCrLf & "The layout-name will be defined by the content of the attribute from the block-insertion."
			tmpTxt &= vbCrLf
			tmpTxt &= vbCrLf & "Page-Setups can be loaded from an external file or from the current file"
			tmpTxt &= vbCrLf & "If the name of a page-setup-template has wildchars (or is not defined at all) the smallest possible page-setup will be used."
		End If
		Return tmpTxt
	End Function
	Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
		Get
			Return "CARPET,TORTERIO_*"
		End Get
	End Property
	Public Overrides ReadOnly Property DateFunctionIntroduction As String
		Get
			Return "2018-10-27"
		End Get
	End Property
	Public Overrides ReadOnly Property DateFunctionLastUpdate As String
		Get
			Return "2018-10-29"
		End Get
	End Property
	Public Overrides Function initAssembly(Path As String) As Boolean
		Dim tmpOK As Boolean = False
		' Nothing in the Try can fail, so the result is True.
		Try

			tmpOK = True
		Catch ex As System.Exception
		End Try
		Return tmpOK
	End Function
	''' <summary>
	''' Shown with the assembly name in the not-activated message of executeFunction.
	''' </summary>
	Public Overrides ReadOnly Property TORTERIORegAppName As String = "Cbox_UserSpec_LayoutFromBlockCARPET"
	Public Overrides ReadOnly Property TORTERIORegAppID As String = "5941"
#End Region 'BASE PROPERTIES

#Region "FUNCTION IMPLEMENTATION"
	Public Overrides Function executeFunction(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
		Dim retOK As Boolean = True

		' The activation check is given this assembly; only when it passes does any document work
		' start.
		If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then

			retOK = createLayoutsFromBlocks(AcadDoc)

		Else
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				TORTERIOTls.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").", Nothing, TORTERIOTls.MsgTypes.All, False, Nothing)
			Else
				TORTERIOTls.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").", Nothing, TORTERIOTls.MsgTypes.All, False, Nothing)
			End If
			retOK = False
		End If
		' Returns False when the module is not activated, no blocks are found, no page
		' setup is found, or createLayouts fails and creates no layout.
		Return retOK
	End Function
	''' <summary>
	''' The job behind the licence check: one layout with a viewport per matching block in modelspace.
	''' False when no block or no page setup is found, or when no layout is created.
	''' </summary>
	Friend Function createLayoutsFromBlocks(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
		Dim retOK As Boolean = True

		Dim NumOfLayoutsCreated As Integer = 0

		' Semicolons become commas so either separator works for several names; a blank filter
		' becomes "*" and selects every block or layer. retOK is still True here, so the test only
		' reads the blank check.
		Dim tmpBlNmFilter As String = pBlockNameFilter.Trim.Replace(";", ",")
		If retOK AndAlso String.IsNullOrEmpty(tmpBlNmFilter) Then tmpBlNmFilter = "*"
		Dim tmpLayNmFilter As String = pLayerNameFilter.Trim.Replace(";", ",")
		If retOK AndAlso String.IsNullOrEmpty(tmpLayNmFilter) Then tmpLayNmFilter = "*"

		Dim tmpLayoutDefs As SortedList(Of String, myLayoutDef) = Nothing
		If retOK Then
			tmpLayoutDefs = myLayoutDef.getLayoutDefsFromBlocks(AcadDoc, tmpBlNmFilter, tmpLayNmFilter, pLayoutNameFromAtt)
			' Nothing and an empty list are treated alike, although getLayoutDefsFromBlocks
			' already turns an empty list into Nothing.
			If tmpLayoutDefs Is Nothing OrElse Not tmpLayoutDefs.Count > 0 Then
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					TORTERIOTls.MessageAdd2("Keine Blöcke für Layoutdefinitionen auswertbar.", Nothing, TORTERIOTls.MsgTypes.All, False, Nothing)
				Else
					TORTERIOTls.MessageAdd2("No Blocks to evaluate for layout creation.", Nothing, TORTERIOTls.MsgTypes.All, False, Nothing)
				End If
				retOK = False
			End If
		End If

		Dim tmpPageSetupDef As myPageSetup = Nothing
		If retOK Then
			tmpPageSetupDef = myPageSetup.getPageSetupDef(AcadDoc, pPageSetupName)
			If tmpPageSetupDef Is Nothing Then
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					TORTERIOTls.MessageAdd2("Keine Seiteneinrichungen/Pagesetups auswertbar.", Nothing, TORTERIOTls.MsgTypes.All, False, Nothing)
				Else
					TORTERIOTls.MessageAdd2("No pagesetups evaluated.", Nothing, TORTERIOTls.MsgTypes.All, False, Nothing)
				End If
				retOK = False
			End If
		End If

		' Each step runs only if the one before succeeded. The created count is printed
		' even when it is zero; a run that creates none of the layouts has failed.
		If retOK Then
			NumOfLayoutsCreated = createLayouts(AcadDoc, tmpLayoutDefs, tmpPageSetupDef)
			retOK = NumOfLayoutsCreated > 0
		End If

		If LanguageCodeShort.ToUpper.StartsWith("DE") Then
			TORTERIOAcCon.AcSendMessage("Layouts erstellt: " & NumOfLayoutsCreated.ToString, True, False, True)
		Else
			TORTERIOAcCon.AcSendMessage("Layouts created: " & NumOfLayoutsCreated.ToString, True, False, True)
		End If

		Return retOK
	End Function
	''' <summary>
	''' Adds all layouts in a single transaction under a document lock and returns how many
	''' viewports were appended; any exception makes it return 0.
	''' </summary>
	Private Function createLayouts(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByRef LayoutDefs As SortedList(Of String, myLayoutDef), ByRef PageSetupDef As myPageSetup) As Integer
		Dim retval As Integer = 0

		Dim myDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
		Dim trAct As Transaction = Nothing

		Try
			myDocLock = AcadDoc.LockDocument()

			trAct = AcadDoc.Database.TransactionManager.StartTransaction
			Dim tmp_LayoutManage As LayoutManager = LayoutManager.Current

			' The requested layer is created or looked up by the helper; its id is used only when
			' valid, otherwise the current layer stays in effect.
			Dim VPLayerId As ObjectId = AcadDoc.Database.Clayer
			If Not String.IsNullOrEmpty(pViewportLayer.Trim) Then
				Dim tmpVPLayerID As ObjectId = CBoxToolsCAD.createLayer(trAct, AcadDoc.Database, pViewportLayer.Trim, False)
				If tmpVPLayerID.IsValid Then VPLayerId = tmpVPLayerID
			End If

			' SortedList values come out in key order, so layouts are created in the sorted order
			' of their names, not in selection order.
			For Each Def As myLayoutDef In LayoutDefs.Values

				Dim newLayoutID As ObjectId = tmp_LayoutManage.CreateLayout(Def.ID)

				Dim tmpLayout As Layout = DirectCast(trAct.GetObject(newLayoutID, OpenMode.ForWrite), Layout)
				' The same page setup object is copied into every new layout, so all layouts share
				' its plot device and paper settings.
				Dim tmpPlSet As PlotSettings = DirectCast(trAct.GetObject(PageSetupDef.SourceObjID, OpenMode.ForRead), PlotSettings)
				tmpLayout.CopyFrom(tmpPlSet)

				' Makes each new layout the current one before its viewport is added, so after the
				' loop the last created layout is left current.
				tmp_LayoutManage.CurrentLayout = Def.ID

				Dim btr As BlockTableRecord = DirectCast(trAct.GetObject(tmpLayout.BlockTableRecordId, OpenMode.ForWrite), BlockTableRecord)

				Dim MyViewPort As New Viewport()

				' The sheet size is the block size times the factor, and the centre at half width
				' and height puts the viewport's lower-left corner at the paper origin. Example: a
				' 420 x 297 block with factor 2 gives an 840 x 594 viewport centred at (420, 297).
				MyViewPort.Width = Def.Length * pScaleFactor
				MyViewPort.Height = Def.Height * pScaleFactor
				MyViewPort.CenterPoint = New Point3d(MyViewPort.Width / 2.0, MyViewPort.Height / 2.0, 0)
				MyViewPort.LayerId = VPLayerId

				btr.AppendEntity(MyViewPort)
				trAct.AddNewlyCreatedDBObject(MyViewPort, True)
				' Counted as soon as the viewport is in the database, before its view is set up.
				retval += 1

				' The view settings are applied only after the viewport has been appended and
				' registered with the transaction.
				MyViewPort.[On] = True
				MyViewPort.ViewDirection = Vector3d.ZAxis
				' The view looks straight down at the block's centre in model space, and
				' ViewCenter at the origin keeps that target in the middle of the viewport.
				MyViewPort.ViewTarget = Def.PntCenter
				MyViewPort.ViewCenter = Point2d.Origin
				' 2π minus the block rotation turns the view back by the block's angle, so the
				' block appears unrotated on the sheet. Example: a block inserted at 30° (0.5236
				' rad) gives a twist of 5.7596 rad, which is 330°.
				MyViewPort.TwistAngle = 360.0 / 180.0 * Math.PI - Def.Rotation
				' Matches the sizing above: a model extent of 420 at scale 2 fills exactly the 840
				' paper units of width.
				MyViewPort.CustomScale = pScaleFactor
				' Locking keeps the scale and target fixed if someone later zooms inside the
				' viewport.
				MyViewPort.Locked = True

			Next

			' If anything above throws, the error is shown, the count goes back to zero and
			' the transaction is disposed without commit, so its viewports and copied
			' settings are discarded.
			trAct.Commit()
		Catch ex As System.Exception
			retval = 0
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				TORTERIOTls.MessageAdd2("Fehler beim Erstellen der Layouts.", ex, TORTERIOTls.MsgTypes.All, False, Nothing)
			Else
				TORTERIOTls.MessageAdd2("Error creating layouts.", ex, TORTERIOTls.MsgTypes.All, False, Nothing)
			End If
		Finally
			' The transaction is disposed before the lock is released.
			If trAct IsNot Nothing Then
				trAct.Dispose()
				trAct = Nothing
			End If
			If myDocLock IsNot Nothing Then
				myDocLock.Dispose()
				myDocLock = Nothing
			End If
		End Try

		Return retval
	End Function
#End Region 'FUNCTION IMPLEMENTATION

#Region "COMMANDLINE INPUT"
	<Browsable(True)>
	<DisplayName("Blockname-Filter")>
	<Description("Blockname-filter for block-insertions to create layouts from (wildchar '?' and '*' allowed, multiple names with comma ',' separated)." & vbCrLf & _
			"Filter für Blocknamen, aus welchen Layouts zu erstellen sind, Mehrfachangaben mit ';' getrennt, WildChar zulässig.")>
	<Category("Function-Details")>
	Public Property BlocknameFilter As String
		Get
			Return pBlockNameFilter
		End Get
		Set(value As String)
			pBlockNameFilter = value
		End Set
	End Property

	<Browsable(True)>
	<DisplayName("Layername-Filter")>
	<Description("Layername-filter for block-insertions to create layout from (wildchar '?' and '*' allowed, multiple names with comma ',' separated)." & vbCrLf & _
			"Layernamen-Filter für Blöcke im Modellbereich, aus welchen Layouts zu erstellen sind, Mehrfachangaben mit ';' getrennt, WildChar zulässig.")>
	<Category("Function-Details")>
	Public Property LayernameFilter As String
		Get
			Return pLayerNameFilter
		End Get
		Set(value As String)
			pLayerNameFilter = value
		End Set
	End Property

	<Browsable(True)>
	<DisplayName("AttName for Layout-Naming")>
	<Description("Name of attribute to be used for layout-name." & vbCrLf & _
			"Attributsname, um Wert für Layoutname zu verwenden.")>
	<Category("Function-Details")>
	Public Property LayoutNameFromATT As String
		Get
			Return pLayoutNameFromAtt
		End Get
		Set(value As String)
			pLayoutNameFromAtt = value
		End Set
	End Property

	''' <summary>
	''' Example at 1.0: a block 420 units wide in model space becomes a 420-unit-wide viewport on
	''' paper.
	''' </summary>
	<Browsable(True)>
	<DisplayName("Scale factor")>
	<Description("Scalefactor as multiplier between block-size and layout-size." & vbCrLf & _
			"Multiplikator von Blockgröße zu Layoutgröße.")>
	<Category("Function-Details")>
	Public Property ScaleFactor As Double
		Get
			Return pScaleFactor
		End Get
		Set(value As Double)
			' Zero or a negative value only raises a message box; the previous factor is kept.
			If value > 0.0 Then
				pScaleFactor = value
			Else
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					MsgBox("Skalierfaktor muss > 0.0 sein!")
				Else
					MsgBox("Scalefactor has to be > 0.0!")
				End If
			End If
		End Set
	End Property

	<Browsable(True)>
	<DisplayName("Pagesetup Name")>
	<Description("Name of existing pagesetup to be used for new layout." & vbCrLf & _
			"Seiteneinrichtungsname zum Erstellen eines Layouts.")>
	<Category("Function-Details")>
	Public Property PageSetupNameFilter As String
		Get
			Return pPageSetupName
		End Get
		Set(value As String)
			pPageSetupName = value
		End Set
	End Property

	<Browsable(True)>
	<DisplayName("Viewport Layer")>
	<Description("Name of layer of the viewport to create, if this value is empty the current layer will be used." & vbCrLf & _
			"Layername für das Ansichtsfenster, wenn kein Layername angegeben, wird der aktuelle Layer verwendet.")>
	<Category("Function-Details")>
	Public Property ViewportLayer As String
		Get
			Return pViewportLayer
		End Get
		Set(value As String)
			' Rejects any name containing a character from the disallowed set and keeps the old
			' value. An empty or Nothing value is accepted and means the current layer is used.
			If Not String.IsNullOrEmpty(value) AndAlso Not value.IndexOfAny(CType(TBC.DisallowedCharForNAMES, Char())) < 0 Then
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					MsgBox("Layername enthält ungültige Zeichen " & _
						   "(unzulässig: '" & TBC.DisallowedCharForNAMES & "')."
							)
				Else
					MsgBox("Layername contains invalid characters " & _
							"(not allowed: '" & TBC.DisallowedCharForNAMES & "')."
							)
				End If
			Else
				pViewportLayer = value
			End If
		End Set
	End Property
#End Region 'COMMANDLINE INPUT

#Region "helper-classes"


	''' <summary>
	''' Holds one page setup for createLayouts. Its SourceObjID always points at a PlotSettings
	''' object in the drawing's plot settings dictionary. Both constructors are private, so
	''' instances come only from getPageSetupDef.
	''' </summary>
	Private Class myPageSetup
		Private pName As String = ""
		Private pPlotConfigName As String = ""
		Private pPlotPaperSize As Point2d
		Private pPageSetupID As ObjectId
		''' <summary>
		''' Used when the name matched a layout rather than a page setup. The layout's plot settings
		''' are copied into a new named page setup stored under the layout's name, so later steps
		''' can read it as PlotSettings. SetAt replaces an existing entry with that key.
		''' </summary>
		Private Sub New(ByRef TrAct As Transaction, ByRef Layout As Layout)
			pName = Layout.LayoutName
			pPlotConfigName = Layout.PlotConfigurationName
			pPlotPaperSize = Layout.PlotPaperSize
			' ModelType carries over whether the source layout is modelspace.
			Dim tmpNewPageSetup As New PlotSettings(Layout.ModelType)
			tmpNewPageSetup.CopyFrom(Layout)
			Dim tmpDict As DBDictionary = DirectCast(TrAct.GetObject(Layout.Database.PlotSettingsDictionaryId, OpenMode.ForWrite), DBDictionary)
			tmpDict.SetAt(pName, tmpNewPageSetup)
			TrAct.AddNewlyCreatedDBObject(tmpNewPageSetup, True)
			pPageSetupID = tmpNewPageSetup.ObjectId
		End Sub
		''' <summary>
		''' An existing page setup is used as it is; only its ObjectId is needed later.
		''' </summary>
		Private Sub New(ByRef TrAct As Transaction, ByRef PageSetup As PlotSettings)
			pName = PageSetup.PlotSettingsName
			pPlotConfigName = PageSetup.PlotConfigurationName
			pPlotPaperSize = PageSetup.PlotPaperSize
			pPageSetupID = PageSetup.ObjectId
		End Sub
		''' <summary>
		''' Searches page setups first and layouts second, taking the first entry whose key equals
		''' the name ignoring case. Returns Nothing when neither matches or when anything throws.
		''' </summary>
		Friend Shared Function getPageSetupDef(ByRef AcadDoc As Bricscad.ApplicationServices.Document, PageSetupName As String) As myPageSetup
			Dim tmpPageSetupDef As myPageSetup = Nothing

			Dim myDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
			Dim trAct As Transaction = Nothing
			Try

				myDocLock = AcadDoc.LockDocument()
				trAct = AcadDoc.Database.TransactionManager.StartTransaction

				Dim tmpDictOfPageSettings As DBDictionary = DirectCast(trAct.GetObject(AcadDoc.Database.PlotSettingsDictionaryId, OpenMode.ForRead), DBDictionary)
				For Each Entry As DBDictionaryEntry In tmpDictOfPageSettings
					If Entry.Key.ToUpper = PageSetupName.ToUpper Then
						Dim tmpPageSetup As PlotSettings = CType(trAct.GetObject(Entry.Value, OpenMode.ForRead), PlotSettings)
						tmpPageSetupDef = New myPageSetup(trAct, tmpPageSetup)
						Exit For
					End If
				Next

				If tmpPageSetupDef Is Nothing Then
					Dim tmpDictOfLayouts As DBDictionary = DirectCast(trAct.GetObject(AcadDoc.Database.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
					For Each Entry As DBDictionaryEntry In tmpDictOfLayouts
						If Entry.Key.ToUpper = PageSetupName.ToUpper Then
							Dim tmpLayout As Layout = CType(trAct.GetObject(Entry.Value, OpenMode.ForRead), Layout)
							tmpPageSetupDef = New myPageSetup(trAct, tmpLayout)
							Exit For
						End If
					Next
				End If

				' This commit keeps a page setup made from a layout in the drawing, because
				' createLayouts opens it later by ObjectId in another transaction.
				trAct.Commit()
			Catch ex As System.Exception
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					TORTERIOTls.MessageAdd2("Fehler beim Auswerten der Pagesetups.", ex, TORTERIOTls.MsgTypes.All, False, Nothing)
				Else
					TORTERIOTls.MessageAdd2("Error evaluating Pagesetups.", ex, TORTERIOTls.MsgTypes.All, False, Nothing)
				End If
			Finally
				If trAct IsNot Nothing Then
					trAct.Dispose()
					trAct = Nothing
				End If
				If myDocLock IsNot Nothing Then
					myDocLock.Dispose()
					myDocLock = Nothing
				End If
			End Try

			Return tmpPageSetupDef
		End Function
		Private ReadOnly Property Key As String
			Get
				Return pName.ToUpper
			End Get
		End Property
		Friend ReadOnly Property SourceObjID As ObjectId
			Get
				Return pPageSetupID
			End Get
		End Property
		Friend ReadOnly Property PageSize As Point2d
			Get
				Return pPlotPaperSize
			End Get
		End Property
	End Class

	''' <summary>
	''' Measures one block insertion in its own unrotated frame: width, height, centre and
	''' lower-left point in world coordinates, its rotation in radians, and a layout name taken from
	''' an attribute. isValid is True only when the id opened as a BlockReference.
	''' </summary>
	Private Class myLayoutDef
		Private pPntCenter As New Point3d
		Private pPntLL As New Point3d
		Private pLength As Double = 0.0
		Private pHeight As Double = 0.0
		Private pRotRad As Double = 0.0

		Private pID As String = ""

		Private pEvaluatedAll As Boolean = False

		''' <summary>
		''' The clone is rotated back by the insertion's rotation about its insertion point, so
		''' GeometricExtents is axis-aligned to the block. The centre and lower-left corner are then
		''' rotated forward again into world coordinates.
		''' </summary>
		Friend Sub New(ByRef TrAct As Transaction, ByRef BlRefID As ObjectId, LayoutFromAtt As String)
			If Not TrAct Is Nothing AndAlso BlRefID.IsValid AndAlso Not BlRefID.IsErased Then
				Dim tmpBr As BlockReference = TryCast(TrAct.GetObject(BlRefID, OpenMode.ForRead), BlockReference)
				If tmpBr IsNot Nothing Then
					Dim tmpBRClone As BlockReference = DirectCast(tmpBr.Clone(), BlockReference)

					Dim mtrxOrgRotZ As Matrix3d = Matrix3d.Rotation(-tmpBr.Rotation, Vector3d.ZAxis, tmpBr.Position)
					tmpBRClone.TransformBy(mtrxOrgRotZ)

					If tmpBRClone.AttributeCollection IsNot Nothing Then
						For Each attRefId In tmpBRClone.AttributeCollection
							Dim attRef As AttributeReference = DirectCast(TrAct.GetObject(attRefId, OpenMode.ForWrite), AttributeReference)
							' The tag is matched with VB Like, so the attribute name may hold
							' wildcards; if several tags match, the last one in the collection
							' wins. No match leaves the ID empty.
							If attRef.Tag.ToUpper Like LayoutFromAtt.ToUpper Then pID = attRef.TextString
							' The text is emptied before the extents are read, after the tag has
							' been checked. The calling transaction is never committed, so these
							' edits are discarded with it.
							If attRef.TextString.Length > 0 Then attRef.TextString = ""
						Next
					End If

					Dim tmpExts As Extents3d = tmpBRClone.GeometricExtents

					Dim mtrxRotZBack As Matrix3d = Matrix3d.Rotation(tmpBr.Rotation, Vector3d.ZAxis, tmpBr.Position)
					' Example: an insertion at (100, 50) rotated 90° whose unrotated extents run
					' from (100, 50) to (520, 347) gives length 420, height 297 and a local centre
					' of (310, 198.5). Rotated back about (100, 50), that centre becomes the world
					' point (-48.5, 260).
					pPntCenter = New Point3d(
						(tmpExts.MaxPoint.X + tmpExts.MinPoint.X) / 2.0, _
						(tmpExts.MaxPoint.Y + tmpExts.MinPoint.Y) / 2.0, _
						(tmpExts.MaxPoint.Z + tmpExts.MinPoint.Z) / 2.0
					).TransformBy(mtrxRotZBack)
					pPntLL = tmpExts.MinPoint.TransformBy(mtrxRotZBack)

					' Length and height are measured in the unrotated frame, so they are the
					' block's own width and height, not its world bounding box.
					pLength = tmpExts.MaxPoint.X - tmpExts.MinPoint.X
					pHeight = tmpExts.MaxPoint.Y - tmpExts.MinPoint.Y
					pRotRad = tmpBr.Rotation

					pEvaluatedAll = True
				End If
			End If
		End Sub

#Region "Properties"
		Friend ReadOnly Property isValid As Boolean
			Get
				Return pEvaluatedAll
			End Get
		End Property
		Friend Property ID As String
			Set(value As String)
				pID = value
			End Set
			Get
				Return pID
			End Get
		End Property
		Friend ReadOnly Property Length As Double
			Get
				Return pLength
			End Get
		End Property
		Friend ReadOnly Property Height As Double
			Get
				Return pHeight
			End Get
		End Property
		Friend ReadOnly Property Rotation As Double
			Get
				Return pRotRad
			End Get
		End Property
		Friend ReadOnly Property PntCenter As Point3d
			Get
				Return pPntCenter
			End Get
		End Property
#End Region 'Properties

#Region "Class-specific methods"
		''' <summary>
		''' Selects blocks through the helper with both filters, builds a myLayoutDef for each, and
		''' keys the valid ones by layout name. Returns Nothing on error or when nothing valid
		''' remains. Its transaction is only read from and is disposed without commit.
		''' </summary>
		Friend Shared Function getLayoutDefsFromBlocks(ByRef AcadDoc As Bricscad.ApplicationServices.Document, BlockNameFilter As String, LayerNameFilter As String, AttNameForLayoutName As String) As SortedList(Of String, myLayoutDef)
			Dim tmpLayoutDefList As New SortedList(Of String, myLayoutDef)

			Dim trAct As Transaction = Nothing
			Dim myDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing

			Try

				myDocLock = AcadDoc.LockDocument()
				trAct = AcadDoc.Database.TransactionManager.StartTransaction

				Dim tmpOK As Boolean = True


				Dim tmpBlSel As ObjectIdCollection = Nothing
				If tmpOK Then
					tmpBlSel = TORTERIOAcTls.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, trAct, BlockNameFilter, LayerNameFilter, True, False, "")
					tmpOK = tmpBlSel IsNot Nothing AndAlso tmpBlSel.Count > 0
				End If


				'Modelspace auslesen
				If tmpOK Then
					For Each tmpObjID As ObjectId In tmpBlSel

						Dim tmpLayoutDef As New myLayoutDef(trAct, tmpObjID, AttNameForLayoutName)
						If tmpLayoutDef.isValid Then

							' An empty or already used name gets the first free suffix from 001 to
							' 999 appended to its trimmed value. Example: a second "A1" becomes
							' "A1001", and an empty name becomes "001".
							If Not String.IsNullOrEmpty(tmpLayoutDef.ID) AndAlso Not tmpLayoutDefList.ContainsKey(tmpLayoutDef.ID) Then
								tmpLayoutDefList.Add(tmpLayoutDef.ID, tmpLayoutDef)
							Else
								Dim tmpLayoutID As String = ""
								Dim ix As Integer
								For ix = 1 To 999
									tmpLayoutID = tmpLayoutDef.ID.Trim & Format(ix, "000")
									If Not tmpLayoutDefList.ContainsKey(tmpLayoutID) Then
										tmpLayoutDef.ID = tmpLayoutID
										tmpLayoutDefList.Add(tmpLayoutID, tmpLayoutDef)
										Exit For
									End If
								Next
								If Not ix < 9999 Then
									'fehler bei Vergabe des Layoutnamens
									If LanguageCodeShort.ToUpper.StartsWith("DE") Then
										TORTERIOTls.MessageAdd2("Fehler bei Evaluierung des Layoutnamens (" & tmpLayoutDef.ID & ").", Nothing, TORTERIOTls.MsgTypes.All, False, Nothing)
									Else
										TORTERIOTls.MessageAdd2("Error evaluating layout-name (" & tmpLayoutDef.ID & ").", Nothing, TORTERIOTls.MsgTypes.All, False, Nothing)
									End If
									tmpOK = False
									tmpLayoutDefList = Nothing
									Exit For
								End If
							End If
						End If
					Next
				End If

			Catch ex As System.Exception
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					TORTERIOTls.MessageAdd2("Fehler beim Evaluieren der Layoutdefinitionen.", ex, TORTERIOTls.MsgTypes.All, False, Nothing)
				Else
					TORTERIOTls.MessageAdd2("Error evaluating layout-definitions.", ex, TORTERIOTls.MsgTypes.All, False, Nothing)
				End If
				' Any exception discards all definitions gathered so far, so the caller gets
				' either a full list or Nothing.
				tmpLayoutDefList = Nothing
			Finally
				If trAct IsNot Nothing Then
					trAct.Dispose()
					trAct = Nothing
				End If
				If myDocLock IsNot Nothing Then
					myDocLock.Dispose()
				End If
			End Try

			' Turns an empty list into Nothing, so callers see a single value for "nothing to
			' create".
			If tmpLayoutDefList IsNot Nothing AndAlso Not tmpLayoutDefList.Count > 0 Then tmpLayoutDefList = Nothing

			Return tmpLayoutDefList
		End Function
#End Region 'Class-specific methods

	End Class

#End Region 'helper-classes

End Class
