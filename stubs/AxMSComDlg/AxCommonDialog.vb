' Stand-in for the common dialog ActiveX control (AxMSComDlg.AxCommonDialog), which is not to be had here:
' only its printer dialog, which the report viewer (002) calls late-bound. ShowPrinter shows the Windows
' Forms PrintDialog; with CancelError set, Cancel raises error 32755 as the control does. The chosen
' printer becomes the default printer of this program (PRINTER, which the printing system reads), as the
' control's PrinterDefault (True unless set otherwise) makes it, so that what prints next goes to it.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Windows.Forms

Namespace AxMSComDlg

    Public Class AxCommonDialog
        Inherits Control
        Implements ISupportInitialize

        Private Const cdlCancel As Integer = 32755
        Private Const cdlPDHidePrintToFile As Integer = &H100000

        Public Sub New()
            Visible = False
        End Sub

        ''' <summary>The ActiveX control's saved state; nothing of it is to be had, so it is kept and not read.</summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property OcxState As AxHost.State

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Property Flags As Integer
        Public Property CancelError As Boolean
        Public Property Copies As Short = 1
        ''' <summary>A Windows device context; there is none here.</summary>
        Public ReadOnly Property hDC As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>The printer and copies chosen in the last ShowPrinter.</summary>
        Private ReadOnly chosen As New PrinterSettings()

        Public Sub ShowPrinter()
            Using dlg As New PrintDialog()
                dlg.PrinterSettings = chosen
                dlg.PrinterSettings.Copies = Copies
                dlg.AllowSelection = False
                dlg.AllowPrintToFile = (Flags And cdlPDHidePrintToFile) = 0
                dlg.UseEXDialog = True
                If dlg.ShowDialog() <> DialogResult.OK Then
                    If CancelError Then Err.Raise(cdlCancel, "CommonDialog", "Cancel was selected.")
                    Return
                End If
                Copies = dlg.PrinterSettings.Copies
                If Not String.IsNullOrEmpty(dlg.PrinterSettings.PrinterName) Then
                    Environment.SetEnvironmentVariable("PRINTER", dlg.PrinterSettings.PrinterName)
                End If
            End Using
        End Sub

    End Class

End Namespace
