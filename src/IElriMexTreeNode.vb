' Defines the contract for a tree node wrapper: it supplies its TreeNode and reacts to expansion,
' clicks, double clicks and property display.
Option Explicit On

Imports System.Windows.Forms

''' <summary>Summary description for IElriMexTreeNode.</summary>
Public Interface IElriMexTreeNode

    Sub ShowFrmProperty()
    Sub OnAppSelectLocation()

    Function GetNode() As TreeNode
    Function OnBeforeExpand(ByRef Node As TreeNode) As Integer
    Sub OnClick(ByRef Node As TreeNode)
    Sub OnDoubleClick(ByRef Node As TreeNode)

End Interface
