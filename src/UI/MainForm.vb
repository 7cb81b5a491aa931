' Declares the main window's designer-managed controls, its Windows device-change message
' constants, a Unicode SendMessage import, the fixed baud-rate list and the form's private state
' fields. Dispose releases the designer's component container before handing off to the base Form.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Threading
Imports YaesuCatControl.Cat
Imports YaesuCatControl.Radio

Namespace UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainForm
    Inherits Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these fields are WithEvents, their events can be bound with Handles clauses, and
    ''' assigning a new control to a field moves those handlers to it.
    ''' </summary>
    Friend WithEvents chkPoll As System.Windows.Forms.CheckBox
    Friend WithEvents nudPollMs As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblPollMs As System.Windows.Forms.Label
    Friend WithEvents btnReadNow As System.Windows.Forms.Button
    Friend WithEvents grpRaw As System.Windows.Forms.GroupBox
    Friend WithEvents txtRaw As System.Windows.Forms.TextBox
    Friend WithEvents chkExpectReply As System.Windows.Forms.CheckBox
    Friend WithEvents btnSendRaw As System.Windows.Forms.Button
    Friend WithEvents lblRawHint As System.Windows.Forms.Label
    Friend WithEvents pnlLogTop As System.Windows.Forms.Panel
    Friend WithEvents chkLogTraffic As System.Windows.Forms.CheckBox
    Friend WithEvents btnClearLog As System.Windows.Forms.Button
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents stsMain As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents prgMain As System.Windows.Forms.ToolStripProgressBar
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, so its handlers may touch controls
    ''' directly.
    ''' </summary>
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
    Friend WithEvents tipMain As System.Windows.Forms.ToolTip
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTheme As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' These are the standard Windows values for the device-change message and its node-changed,
    ''' arrival and removal-complete event codes.
    ''' </summary>
    Private Const WM_DEVICECHANGE As Integer = &H219
    Private Const DBT_DEVNODES_CHANGED As Integer = 7
    Private Const DBT_DEVICEARRIVAL As Integer = &H8000
    Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004

    ''' <summary>
    ''' CharSet.Unicode makes the runtime bind to the wide-character entry point and pass lParam as
    ''' a UTF-16 string pointer.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Unicode)>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer,
                                        wParam As IntPtr, lParam As String) As IntPtr
    End Function

    ''' <summary>
    ''' The baud rates are listed in ascending order.
    ''' </summary>
    Private Shared ReadOnly BaudRates() As Integer =
        New Integer() {4800, 9600, 19200, 38400, 115200}

    Private _currentDefinition As RadioDefinition
    Private _radio As YaesuRadio
    Private _cts As CancellationTokenSource
    Private _busy As Boolean
    Private _pollInFlight As Boolean
    Private _suppressModelChange As Boolean
    Private _logTraffic As Boolean
    Private _powerSliderInitialized As Boolean
    ''' <summary>
    ''' This field, like the port-scan timer and the grid columns, is not WithEvents, so a Handles
    ''' clause cannot name it. Any handler, such as the port-scan timer's Tick, must be attached
    ''' with AddHandler.
    ''' </summary>
    Private grpPresets As GroupBox

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block runs the base Dispose even if disposing the container throws.
        Try
            ' Components are only disposed on the explicit disposing path, never when called from
            ' a finalizer.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
End Namespace
