Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.ComponentModel
Partial Public Class frmToolLibrary
    Inherits System.Windows.Forms.Form

    Dim NewEndmillType As String = "F"
    Dim NewTool As String = False
    Dim CurrentToolBox As String = ""
    Dim CurrentToolSet As String = ""
    Dim CurrentToolsetToolbox As String = ""
    Dim CurrentToolToolset As String = ""
    Dim CurrentTool As String = ""
    Dim ToolType As String = ""
    Dim VendorMode As Boolean = False
    Public AppPath As String = ""
    Public ShowSelect As Boolean = False
    ''' <summary>
    ''' Starts True, so the form reports a cancel unless something clears it before it closes.
    ''' </summary>
    Public IsCancel As Boolean = True
    ''' <summary>
    ''' The chosen tool's row (CreateToolData), filled when a tool is selected for the caller.
    ''' </summary>
    Public ToolData As System.Data.DataTable

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' In Finally so the base form is still disposed if disposing the components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

End Class
