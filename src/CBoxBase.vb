Imports System.ComponentModel

Namespace Global.CBoxTools

    ''' <summary>
    ''' A function of the plug-in (script item): the dialog of the CBOX command lists it by its
    ''' names, shows its properties and runs executeFunction on the open drawing.
    ''' </summary>
    Public MustInherit Class CBoxBase

#Region "Item-Information, name, description"

        <Browsable(False)>
        Public MustOverride ReadOnly Property AcScriptItemName As String
        <Browsable(False)>
        Public MustOverride ReadOnly Property AcScriptItemDescription As String
        <Browsable(False)>
        Public MustOverride ReadOnly Property AcScriptItemGroupName As String
        <Browsable(False)>
        Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean
        <Browsable(False)>
        Public MustOverride ReadOnly Property AcScriptItemName_DISPLAY As String
        Public MustOverride Function AcScriptItemDescriptionsLong() As String
        <Browsable(False)>
        Public MustOverride ReadOnly Property DateFunctionIntroduction As String
        <Browsable(False)>
        Public MustOverride ReadOnly Property DateFunctionLastUpdate As String

#End Region

        Public MustOverride Function initAssembly(ByVal Path As String) As Boolean

#Region "TORTERIORegApp Registration"

        <Browsable(False)>
        Public MustOverride ReadOnly Property TORTERIORegAppName As String
        <Browsable(False)>
        Public MustOverride ReadOnly Property TORTERIORegAppID As String

        ''' <summary>Companies the module is limited to; empty when it is not limited.</summary>
        <Browsable(False)>
        Public Overridable ReadOnly Property ModuleLimitedToCompanies As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>The licence check: asks the licence server whether this module is activated for Asm.</summary>
        Public Function IsActivated(ByVal Asm As System.Reflection.Assembly) As Boolean
            Return LicenceServer.IsModuleActivated(TORTERIORegAppName, TORTERIORegAppID, ModuleLimitedToCompanies, Asm)
        End Function

#End Region

#Region "Language"

        ' The languages of the tables in CBoxToolsCAD.CBoxConstants, in their order.
        Private Shared ReadOnly LanguageCodes() As String = {"EN", "DE"}

        ''' <summary>The two-letter code of the current UI language, upper case.</summary>
        Public Shared ReadOnly Property LanguageCodeShort As String
            Get
                Return System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper
            End Get
        End Property

        ''' <summary>The index of the current UI language in the language tables; -1 for any other language.</summary>
        Public Shared ReadOnly Property LanguageCodeAsInt As Integer
            Get
                Return Array.IndexOf(LanguageCodes, LanguageCodeShort)
            End Get
        End Property

#End Region

        Public MustOverride Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean

    End Class

End Namespace
