' Exports each paper layout of the current drawing to its own DWG file by queuing host commands
' rather than writing files directly. executeFunction checks activation and then calls
' exportLayouts. exportLayouts reads the layout names in a read-only transaction and builds a
' target path for each through getExportFileName, using the DestFileName pattern. It skips files
' that already exist unless Overwrite is set, and queues a LISP call that switches CTAB and runs
' EXPORTLAYOUT. FILEDIA is forced to 0 for those queued calls, and a last queued setvar restores
' it; the remaining members supply German or English texts.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.GraphicsInterface


Imports System.Reflection
Imports System.Collections.Generic
Imports System.Runtime.InteropServices


Imports System.ComponentModel
Imports System.Drawing.Design

Imports CBoxTools
Imports CBoxToolsCAD


''' <summary>
''' Marked serializable, so the two parameter fields at the end of the class go along with any
''' serialized instance.
''' </summary>
<Serializable>
Public Class AcScriptObjects_CADPLOT_LayoutExportToDWG
    Inherits CBoxBase


#Region "Item-Information, name, description"

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' German text is chosen whenever the short language code starts with "DE" in any
            ' letter case; every other code gets English. The same test recurs throughout the
            ' class.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layouts exportieren als DWG"
            Else
                Return "Layouts export as DWGs"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName + ": " + vbNewLine + "Layouts exportieren als DWG"
            Else
                Return AcScriptItemGroupName + ": " + vbNewLine + "Layouts export as DWGs"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Dim sRes As String = "PLOT" ' Default

            Try
                ' The group name is looked up by the numeric language code; any exception there
                ' leaves the default "PLOT".
                sRes = CBoxConstants.CBoxGroupName_PLOT(LanguageCodeAsInt)
            Catch ex As Exception

            End Try

            Return sRes
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layouts exportieren als DWG"
            Else
                Return "Layouts export as DWGs"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sDESC As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sDESC = "Diese Funktion erstellt aus Layouts einzelne DWG-Dateien."
            sDESC += vbNewLine
            sDESC += vbNewLine & "Die Dateinamen entsprechen dem DWG-Namen der aktuellen Datei, dann ein Underline, dann der Name des Layouts"
        Else
            sDESC = "This function exports all layouts as new DWG-files."
            sDESC += vbNewLine
            sDESC += vbNewLine & "The filenames are defined by the filename of this/the current dwg-file, then an underscore, and at least the layout name."
        End If

        Return sDESC
    End Function

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-05-05"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get

            Return "2019-05-05"

        End Get
    End Property

#End Region

    ''' <summary>
    ''' Nothing to prepare here, so this reports success for every path given.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bRes As Boolean = False

        Try

            bRes = True

        Catch ex As Exception

        End Try
        Return bRes
    End Function

#Region "TORTERIORegApp Registration"

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"

    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

#End Region

#Region "CAD Execute/Interaction"

    ''' <summary>
    ''' Returns False only when the activation check fails. Errors inside the export are reported by
    ''' exportLayouts itself and still give True.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim bRes As Boolean = True

        Dim Asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

        ' The check is made against the assembly that contains this class, so the result depends
        ' on that assembly rather than the caller's.
        If IsActivated(Asm) Then

            exportLayouts(AcadDoc)

        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert.")
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated.")
            End If

            bRes = False
        End If

        Return bRes
    End Function

    ''' <summary>The job behind the licence check: hands the host one export command per paper layout.</summary>
    Friend Sub exportLayouts(ByVal AcadDoc As Bricscad.ApplicationServices.Document)

        ' = = = = = = = = = =

        Dim oLayouts As New List(Of String)

        Dim tr As Transaction = Nothing
        Try
            tr = AcadDoc.Database.TransactionManager.StartTransaction
            ' The layout dictionary holds every layout, model space included. Model space is
            ' filtered out later by name rather than here.
            Dim oDBLayouts As DBDictionary = tr.GetObject(AcadDoc.Database.LayoutDictionaryId, OpenMode.ForRead)
            For Each oDBLayout As DBDictionaryEntry In oDBLayouts
                Dim layoutId As ObjectId = oDBLayout.Value
                ' Invalid or erased entries are skipped, so deleted layouts still left in the
                ' dictionary are not exported.
                If layoutId.IsValid Then
                    If Not layoutId.IsErased Then
                        Dim layout As Layout = tr.GetObject(layoutId, OpenMode.ForRead)
                        oLayouts.Add(layout.LayoutName)
                    End If
                End If
            Next
        Catch ex As Exception
            ' The list keeps any names read before the failure, and those layouts are still
            ' processed below.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der Layouts.", ex)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating layouts", ex)
            End If
        Finally
            If tr IsNot Nothing Then
                tr.Dispose()
                tr = Nothing
            End If
        End Try

        Dim oLayoutsExported As Integer = 0
        Dim oDocLock As DocumentLock = Nothing
        ' Read before the Try so the restore queued in Finally always has the user's original
        ' value, even if the loop fails.
        Dim oFileDia As Object = Application.GetSystemVariable("FILEDIA")
        Try

            Dim sFileNameWithoutExt As String = Left(AcadDoc.Name, AcadDoc.Database.Filename.Length - 4)
            ' With FILEDIA at 0, EXPORTLAYOUT reads the file name from the command line instead of
            ' opening a dialog.
            Application.SetSystemVariable("FILEDIA", 0)

            ' ======================================================================
            ' Schalten CTAB auf das entsprechende Layout (muss ja irgendwo passieren)
            For Each sLayout As String In oLayouts

                ' The upper-cased name is compared, so "Model" in any letter case is skipped.
                If sLayout.ToUpper = "MODEL" Then
                    Continue For
                End If
                Dim sFileNameDWG As String = getExportFileName(sFileNameWithoutExt, sLayout)

                ' Skipped layouts are not counted in oLayoutsExported.
                If My.Computer.FileSystem.FileExists(sFileNameDWG) AndAlso pOverwrite = False Then
                    Continue For ' Datei vorhanden und kein Überschreiben
                End If

                Dim sCmd As String = "(command " & Chr(34) & "CTAB" & Chr(34) & " "
                ' The layout name goes inside a LISP string, so backslashes are doubled and double
                ' quotes escaped; a layout named A"1 becomes "A\"1".
                sCmd += Chr(34) & sLayout.Replace("\", "\\").Replace(Chr(34), "\" & Chr(34)) & Chr(34) & " "
                sCmd += Chr(34) & "_.EXPORTLAYOUT" & Chr(34) & " "
                ' Backslashes in the path become forward slashes, so C:\Plans\House_A1.DWG is sent
                ' as "C:/Plans/House_A1.DWG", with no escape sequences for LISP to read.
                sCmd += Chr(34) & sFileNameDWG.Replace("\", "/").Replace(Chr(34), "\" & Chr(34)) & Chr(34) & ")" + vbCr

                ' The commands are only queued and run after this method returns, so
                ' oLayoutsExported counts queued exports, not files written, and errors
                ' inside them are not caught here.
                AcadDoc.SendStringToExecute(sCmd, True, True, True)
                oLayoutsExported += 1

            Next

        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Schalten durch Layouts.", ex)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error switching through layouts", ex)
            End If
        Finally
            If tr IsNot Nothing Then
                tr.Dispose()
                tr = Nothing
            End If
            If oDocLock IsNot Nothing Then
                oDocLock.Dispose()
                oDocLock = Nothing
            End If
            ' Must still be 0 when the queued EXPORTLAYOUT calls run after this method
            ' returns, or they would ask for the file in a dialog. The setvar queued after
            ' them gives FILEDIA back the value it had before.
            Application.SetSystemVariable("FILEDIA", 0)
            ' Queued after all export commands, this setvar runs last and puts back the value
            ' captured before the loop.
            AcadDoc.SendStringToExecute("(setvar " & Chr(34) & "FILEDIA" & Chr(34) & " " & oFileDia.ToString & ")" + vbCr, True, True, True)
        End Try

        ' = = = = = = = = = = 

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            ' The count covers queued exports only, so a run where every file already existed
            ' reports 0.
            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Layouts exportiert: " + oLayoutsExported.ToString, True, False, True)
        Else
            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Layouts exported: " + oLayoutsExported.ToString, True, False, True)
        End If

    End Sub

    ''' <summary>
    ''' Builds the target path by filling the placeholders in the DestFileName pattern. The whole
    ''' pattern is upper-cased first, so the tokens match in any case and fixed text comes out in
    ''' capitals, while the substituted names keep their own case.
    ''' </summary>
    Private Function getExportFileName(ByVal DwgFileName As String, ByVal LayoutName As String) As String
        Dim sFileNameWithoutExt As String = DwgFileName
        ' A trailing .dwg in any case is removed so the drawing name is not given a second
        ' extension.
        If sFileNameWithoutExt.ToUpper.EndsWith(".DWG") Then
            sFileNameWithoutExt = Left(sFileNameWithoutExt, sFileNameWithoutExt.Length - 4)
        End If

        Dim sRes As String = pDestFileName.ToUpper
        If String.IsNullOrEmpty(sRes) Then
            ' An empty pattern falls back to the default, drawing name, underscore, layout name.
            sRes = "<<DrawingName>>_<<LayoutName>>.dwg".ToUpper
        End If
        If sRes.Contains("<<DrawingName>>".ToUpper) Then
            ' Only the text before and after the first occurrence is kept, so anything after a
            ' second <<DrawingName>> is dropped; the same holds for <<LayoutName>> below. With
            ' drawing C:\Plans\House and layout A1, the default gives C:\Plans\House_A1.DWG.
            Dim sParts() As String = Split(sRes, "<<DrawingName>>".ToUpper)
            sRes = sParts(0) + sFileNameWithoutExt + sParts(1)
        End If
        If sRes.Contains("<<LayoutName>>".ToUpper) Then
            Dim sParts() As String = Split(sRes, "<<LayoutName>>".ToUpper)
            sRes = sParts(0) + LayoutName + sParts(1)
        End If

        ' check hier nicht auf existierende Datei, da kann ja mehrfach exportiert werden. Check passiert später   
        If Not sRes.EndsWith(".DWG") Then
            sRes += ".dwg"
        End If

        Return sRes
    End Function

#End Region


#Region "Function-Parameter"

    ''' <summary>
    ''' False by default, so existing target files are kept and their layouts skipped.
    ''' </summary>
    Private pOverwrite As Boolean = False
    ''' <summary>
    ''' Default pattern; getExportFileName replaces both tokens at export time.
    ''' </summary>
    Private pDestFileName As String = "<<DrawingName>>_<<LayoutName>>.dwg"

    <Browsable(True)>
    <DefaultValueAttribute("<<DrawingName>>_<<LayoutName>>.dwg")>
    <DisplayName("FileName (to save to)")>
    <Description("Name of DWG-File to be created." & vbNewLine _
                 & "If '<<DrawingName>>' is part of this value the destination file will automatically be created into the same folder as the drawing and the name of the drawing will be used as replacement to '<<DrawingName>>', same for <<LayoutName>> (which should be there by default, otherwise all layouts would be exported with the same dwg-name)." & vbNewLine _
                 & "Name der Exportdatei (XLSX). Wenn '<<DrawingName>>' Teil des Dateinamens ist, dann wird dieser Teil durch den Namen der DWG-Datei ersetzt, aus der heraus exportiert wird und die Datei wird in den Ordner abgelegt, in welcher auch die DWG-Datei gespeichert ist, <<LayoutName>> verwendet den Namen des Layouts an dieser Position (dieser Parameter sollte vorhanden sein, sonst würde bei mehreren Layouts das vorige immer überschrieben werden).")>
    <Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DWG_CREATE), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property DestFileName() As String
        Get
            Return pDestFileName
        End Get
        Set(ByVal value As String)
            ' The trimmed value is stored before validation, so a name without .DWG is kept even
            ' after the warning. getExportFileName then appends .dwg to it.
            pDestFileName = value.Trim()

            ' An empty value is accepted; exports then use the default pattern.
            If value.Trim.Length = 0 Then
                ' auch ok
            ElseIf (pDestFileName.ToUpper.EndsWith(".DWG") = False) Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Angegebener Dateiname 'FileName (to save to)' ist kein gültiger Typ (zulässig: *.DWG).")
                Else
                    MsgBox("File specified in 'FileName (to save to)' does not have an allowed extension (allowed: .DWG).")
                End If
            ElseIf Not My.Computer.FileSystem.FileExists(value.Trim) Then
                ' auch ok, wird später erstellt
            End If

        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Overwrite existing files")>
    <Description("Overwrite file if it already exits, otherwise ignore the layout." & vbNewLine _
                 & "Überschreiben einer bestehenden Datei, anderenfalls wird das Layout ignoriert.")>
    <Category("Function-Details")>
    Public Property Overwrite() As Boolean
        Get
            Return pOverwrite
        End Get
        Set(ByVal value As Boolean)
            ' Read only at export time, when deciding whether an existing file blocks the export
            ' of its layout.
            pOverwrite = value
        End Set
    End Property

#End Region

End Class
