' Declares two public enums: HKEY names five registry root keys, and Extender lists the hosts a
' component can target, with its ComVisibleAttribute set to False so COM clients don't see it.
#Region " Option statements "

Option Explicit On
Option Strict On

#End Region

#Region " Imports "

Imports System.Reflection.Assembly

#End Region

#Region " HKEY enum "


Public Enum HKEY
    HKEY_CURRENT_USER
    HKEY_CLASSES_ROOT
    HKEY_LOCAL_MACHINE
    HKEY_USERS
    HKEY_CURRENT_CONFIG
End Enum

#End Region

<Runtime.InteropServices.ComVisible(False)> _
Public Enum Extender
    ''' <summary>
    ''' Default is the first member and so has value 0, which means an unset Extender variable
    ''' equals Default.
    ''' </summary>
    [Default]
    ActiveXControl
    VBAAddin
    VisioAddin
    ExcelAddin
    WordAddin
    AccessAddin
    FrontPageAddin
    InfoPathAddin
    MS_ProjectAddin
    OutlookAddin
    PowerPointAddin
    PublisherAddin
    OneNoteAddin
    VB6Addin
    VisualBasicCustomTool
    CSharpCustomTool
    VSAddin 'dotnet addin to vs or vsnet
End Enum
