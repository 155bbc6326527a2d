' Holds one Collection field, gColors, private to this module.
Option Strict On
Option Explicit On

Imports System.Math

Module mMenus

#Region "Menus"
    Private gColors As Collection
#End Region

End Module
