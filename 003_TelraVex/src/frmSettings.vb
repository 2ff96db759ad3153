Imports System.Windows.Forms
Imports C1
Imports Microsoft.VisualBasic
Imports System.Drawing


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmSettings
    Inherits System.Windows.Forms.Form

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' These control fields are declared WithEvents, so any handler with a Handles clause for one
    ''' of them is attached whenever the field is assigned. Friend lets other code in the same
    ''' assembly reach them.
    ''' </summary>
    Friend WithEvents txtDpBaseName As System.Windows.Forms.TextBox
    Friend WithEvents txtDpPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtDpLogin As System.Windows.Forms.TextBox
    Friend WithEvents txtDpServerName As System.Windows.Forms.TextBox
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents btnSaveDpServerName As System.Windows.Forms.Button
    Friend WithEvents btnSaveDpLogin As System.Windows.Forms.Button
    Friend WithEvents btnSaveDpPassword As System.Windows.Forms.Button
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxDpEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxStartup2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxStartup3 As System.Windows.Forms.CheckBox
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents lblStartNumberDP As System.Windows.Forms.Label
    Friend WithEvents btnSaveUploadRedTableFromCenter As System.Windows.Forms.Button
    Friend WithEvents CheckBoxUploadRedTableFromCenter As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxAPEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents btnCheckStartCM As System.Windows.Forms.Button
    Friend WithEvents CheckBoxCheckStartCM As System.Windows.Forms.CheckBox
    Friend WithEvents btnSaveAP As System.Windows.Forms.Button
    Friend WithEvents CheckBoxResizeAP As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxFormatAP As System.Windows.Forms.ComboBox

    ''' <summary>
    ''' Color is a structure, so both colour fields hold Color.Empty until code assigns them.
    ''' </summary>
    Dim ColorTxtBackDef As Color
    Dim ColorChbBackDef As Color
    ''' <summary>
    ''' Until set, IsLoad and iChangeSettings default to False, and the three integers on the next
    ''' line default to zero.
    ''' </summary>
    Dim IsLoad As Boolean
    Dim DeleteOldOrders, DeleteRedTableDay, RedTableKeepMonths As Integer
    Dim iChangeSettings As Boolean

    ''' <summary>
    ''' WithEvents fields stay Nothing until assigned, so code that touches the controls belongs
    ''' after this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Форма переопределяет dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Dispose run even if disposing the component container throws.
        Try
            ' The container is released only on an explicit Dispose, when disposing is True, and
            ' not on the finalizer path. The Nothing check covers a form that never created a
            ' container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base Form releases its own resources here, for both the disposing and the
            ' finalizer case.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
