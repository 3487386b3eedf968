' Builds the about dialog's two rich text panels in code and wires its buttons. The release notes
' and diagnostics buttons each open their own window modally. Hyperlinks open in the system's
' default handler, and Escape or the close button dismisses the dialog.
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Navigation

Public Class aboutwindow

    ''' <summary>
    ''' The field initializer runs during construction, so the application's main window must
    ''' already be a MainWindow by then; any other window type makes the cast throw.
    ''' </summary>
    Private mw As Object = CType(Application.Current.MainWindow, MainWindow)

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Each sentence goes into its own Paragraph, so each one renders as a separate block, and
        ' each document is attached only after it is filled.
        Dim doc As New Documents.FlowDocument
        Dim docDonate As New Documents.FlowDocument
        doc.Blocks.Add(New Documents.Paragraph(New Documents.Run("STINGRAY is the 4th generation of Galvitec Player, coded exclusively for your favourite service.")))
        doc.Blocks.Add(New Documents.Paragraph(New Documents.Run("Written completely from scratch using 64-bit modern technologies, this is the best ever version of the product, adding more features to enhance your experience.")))
        doc.Blocks.Add(New Documents.Paragraph(New Documents.Run("Stingray was written by GalvitecM and uses the following libraries: LibVLCSharp, Newtonsoft JSON and WPF-UI.")))
        doc.Blocks.Add(New Documents.Paragraph(New Documents.Run("Thanks to testers and those who donated to Silkworm, your support is appreciated.")))
        ' Assigning the document replaces whatever content the rich text box started with.
        Me.rtbAboutText.Document = doc

        docDonate.Blocks.Add(New Documents.Paragraph(New Documents.Run("STINGRAY is provided FREE OF CHARGE, however, if you would like to say thank you for the time and effort put into the app please consider making a donation; everything goes to hosting costs and ensures development continues.")))
        Me.rtbDonateText.Document = docDonate
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        ' UseShellExecute must be True so the URI is handed to the operating system's default
        ' handler rather than treated as an executable path.
        Dim psi As New ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True}
        Process.Start(psi)
        ' Marking the routed event handled stops any outer handler from acting on the same link.
        e.Handled = True
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnReleaseNotes_Click(sender As Object, e As RoutedEventArgs) Handles btnReleaseNotes.Click
        Dim rn As New releasenotes
        ' ShowDialog blocks here until the release notes window closes.
        rn.ShowDialog()
    End Sub

    Private Sub btnDiagnostics_Click(sender As Object, e As RoutedEventArgs) Handles btnDiagnostics.Click
        Dim diag As New diagnostics
        diag.ShowDialog()
    End Sub
End Class
