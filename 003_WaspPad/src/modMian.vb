''' <summary>
''' Shared constants: ids for the menus and the command groups, version and product numbers, and the
''' registry app name, sections and keys, including those for print setup. Each menu id has a group
''' id with the same text, and both Sponsor entries use "Significant" rather than their own name.
''' </summary>
Friend Module modMian

#Region " Const "

#Region " Menu Ids "
    Friend Const k_sMenuId_File As String = "File"
    Friend Const k_sMenuId_Edit As String = "Edit"
    Friend Const k_sMenuId_View As String = "View"
    Friend Const k_sMenuId_Selection As String = "Selection"
    Friend Const k_sMenuId_Insert As String = "Insert"
    Friend Const k_sMenuId_Help As String = "Help"
    ''' <summary>
    ''' Lookups for this menu must use the text "Significant", not the constant's name.
    ''' </summary>
    Friend Const k_sMenuId_Sponsor As String = "Significant"
    Friend Const k_sMenuId_Debug As String = "Debug"
#End Region

#Region " Commands grouping "
    ''' <summary>
    ''' The group ids repeat the menu ids text for text, with one extra, Records, which has no menu
    ''' id of its own.
    ''' </summary>
    Friend Const k_sCmdMngrId_File As String = "File"
    Friend Const k_sCmdMngrId_View As String = "View"
    Friend Const k_sCmdMngrId_Records As String = "Records"
    Friend Const k_sCmdMngrId_Edit As String = "Edit"
    Friend Const k_sCmdMngrId_Selection As String = "Selection"
    Friend Const k_sCmdMngrId_Insert As String = "Insert"
    Friend Const k_sCmdMngrId_Help As String = "Help"
    Friend Const k_sCmdMngrId_Sponsor As String = "Significant"
    Friend Const k_sCmdMngrId_Debug As String = "Debug"
#End Region

    'VERSION AND INFO
    Public Const k_sversionWaspPad As String = "1.0.0"
    Public Const k_idproductWaspPad As Integer = 2
    Public Const k_idnewschannelWaspPad As Integer = 1

#Region " Registry roots "
    'Registry ROOT
    Public Const k_sRegAppname As String = "Promopad"
    'Registry sections
    Public Const k_sRegSec_General As String = "General"
    Public Const k_sRegSec_Files As String = "Files"
    Public Const k_sRegSec_Help As String = "Help"
    'Registry keys
    Public Const k_sRegKey_Help_HelpInMenus As String = "WantedInMenus"
    Public Const k_sRegkey_PreviousConnections As String = "PreviousConnections"
#End Region
    'Registry keys for print setup
    Public Const k_sRegKey_Print_Margin_Top As String = "Print_Margin_Top"
    Public Const k_sRegKey_Print_Margin_Left As String = "Print_Margin_Left"
    Public Const k_sRegKey_Print_Margin_Bottom As String = "Print_Margin_Bottom"
    Public Const k_sRegKey_Print_Margin_Right As String = "Print_Margin_Right"
    Public Const k_sRegKey_Print_PaperKind As String = "Print_PaperKind"
    Public Const k_sRegKey_Print_PaperSource As String = "Print_PaperSource"
    Public Const k_sRegKey_Print_Landscape As String = "Print_Landscape"

#End Region


End Module
