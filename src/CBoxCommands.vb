Imports System.Windows.Forms
Imports Teigha.Runtime

''' <summary>The start of the plug-in: the command CBOX lists its functions and runs the chosen one.</summary>
Public Class CBoxCommands

    <CommandMethod("CBOX")>
    Public Sub ShowCBox()
        ' Each run of CBOX makes new items through getScriptItems, so values set in the property
        ' grid last only until the dialog closes. Using disposes the form once ShowDialog returns.
        Using oDialog As New CBoxDialog(getScriptItems())
            oDialog.ShowDialog()
        End Using
    End Sub

    ''' <summary>The enabled functions of this plug-in, ordered by group and name.</summary>
    Friend Shared Function getScriptItems() As List(Of CBoxBase)
        ' This assembly's types are scanned for items, and its file path is handed to each item's
        ' initAssembly.
        Dim Asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim oItems As New List(Of CBoxBase)
        For Each oType As Type In Asm.GetTypes()
            ' CBoxBase is not a subclass of itself, and abstract subclasses are skipped. A
            ' concrete subclass without a public parameterless constructor makes CreateInstance
            ' throw, which ends the listing.
            If oType.IsSubclassOf(GetType(CBoxBase)) AndAlso Not oType.IsAbstract Then
                Dim oItem As CBoxBase = Activator.CreateInstance(oType)
                oItem.initAssembly(Asm.Location)
                If oItem.AcScriptItemEnabled Then
                    oItems.Add(oItem)
                End If
            End If
        Next
        ' Items are sorted by group, then by name within a group: with groups PLOT and DRAW, all
        ' DRAW items come ahead of all PLOT items.
        Return oItems.OrderBy(Function(oItem) oItem.AcScriptItemGroupName).ThenBy(Function(oItem) oItem.AcScriptItemName).ToList()
    End Function

End Class

''' <summary>The dialog of the command CBOX: the functions, the chosen one's texts and properties, and a button that runs it.</summary>
Friend Class CBoxDialog
    Inherits Form

    ''' <summary>
    ''' The list reads the property named by DisplayMember from each item, so it shows
    ''' AcScriptItemName_DISPLAY.
    ''' </summary>
    Private ReadOnly lstItems As New ListBox With {.Dock = DockStyle.Left, .Width = 320, .DisplayMember = "AcScriptItemName_DISPLAY"}
    Private ReadOnly txtDescription As New TextBox With {.Dock = DockStyle.Top, .Height = 180, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly grdProperties As New PropertyGrid With {.Dock = DockStyle.Fill}
    Private ReadOnly btnRun As New Button With {.Dock = DockStyle.Bottom, .Height = 32, .Text = "Run"}

    Public Sub New(ByVal Items As List(Of CBoxBase))
        Text = "CBox"
        Width = 1000
        Height = 640
        ' The control added last is docked first.
        Controls.AddRange({grdProperties, txtDescription, btnRun, lstItems})
        lstItems.Items.AddRange(Items.ToArray())
        AddHandler lstItems.SelectedIndexChanged, AddressOf showItem
        AddHandler btnRun.Click, AddressOf runItem
        ' Selecting the first row raises SelectedIndexChanged, which fills the text and the grid.
        ' With no items, both stay empty.
        If lstItems.Items.Count > 0 Then
            lstItems.SelectedIndex = 0
        End If
    End Sub

    Private Sub showItem(ByVal sender As Object, ByVal e As EventArgs)
        Dim oItem As CBoxBase = lstItems.SelectedItem
        ' Line breaks are made uniform: every CRLF becomes LF, then every LF becomes CRLF. "a CRLF
        ' b LF c" thus ends as "a CRLF b CRLF c", and the box breaks at both.
        txtDescription.Text = (oItem.AcScriptItemDescription & vbNewLine & vbNewLine & oItem.AcScriptItemDescriptionsLong() & vbNewLine & vbNewLine _
            & "Introduced: " & oItem.DateFunctionIntroduction & ", last update: " & oItem.DateFunctionLastUpdate).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        ' Properties marked Browsable(False) in CBoxBase stay hidden in the grid.
        grdProperties.SelectedObject = oItem
    End Sub

    Private Sub runItem(ByVal sender As Object, ByVal e As EventArgs)
        Dim oItem As CBoxBase = lstItems.SelectedItem
        ' SelectedItem is Nothing when the list is empty, and Run then does nothing.
        If oItem IsNot Nothing Then
            oItem.executeFunction(Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument)
            Close()
        End If
    End Sub

End Class
