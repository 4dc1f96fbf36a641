Namespace PelmeZo
''' <summary>Options the wizards hand to clsTin, and the failure codes of its steps.</summary>
Public Module tinConstants
    Public Const C_Enter As String = "ENTER"
    Public Const C_Bound As String = "BOUNDARY"
    Public Const C_Edge As String = "EDGE"
    Public Const C_Tinline As String = "TINLINE"
    Public Const C_FeatureClass As String = "FEATURECLASS"

    Public Const E_FileNotRead As Integer = 1000001
    Public Const E_WrongShape As Integer = 1000002
    Public Const E_UnknownOption As Integer = 1000003
    Public Const E_NothingToWrite As Integer = 1000004
End Module
End Namespace
