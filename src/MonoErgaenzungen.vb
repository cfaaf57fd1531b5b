' Fills gaps in the Mono class library with local equivalents of newer .NET members. The fill and
' draw helpers for rounded rectangles both build their outline through AddRoundedRectangle, and
' the generic WaitAsync passes its work to the non-generic one. EigenesZertifikat uses
' BouncyCastle to create a key pair and a certificate, packs both into PKCS#12 bytes and passes
' those to the X509Certificate2 base constructor. TaskDialogPage carries the title, heading, text
' and icon, and TaskDialog.ShowDialog turns them into a modal form built on the spot.
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Asn1.Sec
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

' Was Mono gegenüber .NET fehlt: abgerundete Rechtecke, WaitAsync, DeviceDpi, ein kleiner
' TaskDialog und das selbst signierte Zertifikat (CertificateRequest)
Public Module MonoErgaenzungen

    <Extension>
    Public Sub AddRoundedRectangle(pfad As GraphicsPath, rand As Rectangle, ecke As Size)
        ' StartFigure keeps this outline separate from any figure already in the path. The four
        ' arcs then run clockwise from the top-left corner, and GDI+ joins each arc to the next
        ' with a straight edge. ecke is the box around each corner's ellipse, so the radius is
        ' half of it: ecke 10x10 gives 5-pixel corners.
        pfad.StartFigure()
        pfad.AddArc(rand.X, rand.Y, ecke.Width, ecke.Height, 180, 90)
        pfad.AddArc(rand.Right - ecke.Width, rand.Y, ecke.Width, ecke.Height, 270, 90)
        pfad.AddArc(rand.Right - ecke.Width, rand.Bottom - ecke.Height, ecke.Width, ecke.Height, 0, 90)
        pfad.AddArc(rand.X, rand.Bottom - ecke.Height, ecke.Width, ecke.Height, 90, 90)
        ' Closing the figure draws the left edge from the bottom-left arc back to the start of the
        ' first arc.
        pfad.CloseFigure()
    End Sub

    <Extension>
    Public Sub FillRoundedRectangle(zeichnung As Graphics, pinsel As Brush, rand As Rectangle, ecke As Size)
        Using pfad As New GraphicsPath
            pfad.AddRoundedRectangle(rand, ecke)
            zeichnung.FillPath(pinsel, pfad)
        End Using
    End Sub

    <Extension>
    Public Sub DrawRoundedRectangle(zeichnung As Graphics, stift As Pen, rand As Rectangle, ecke As Size)
        Using pfad As New GraphicsPath
            pfad.AddRoundedRectangle(rand, ecke)
            zeichnung.DrawPath(stift, pfad)
        End Using
    End Sub

    <Extension>
    Public Async Function WaitAsync(aufgabe As Task, frist As TimeSpan) As Task
        ' Whichever task finishes first wins. If the delay wins, a TimeoutException is thrown, but
        ' aufgabe is not cancelled and keeps running. If aufgabe wins, the delay is simply left to
        ' run out.
        If Await Task.WhenAny(aufgabe, Task.Delay(frist)) IsNot aufgabe Then Throw New TimeoutException
        ' Awaiting the finished task passes on its exception or cancellation instead of hiding it.
        Await aufgabe
    End Function

    <Extension>
    Public Async Function WaitAsync(Of T)(aufgabe As Task(Of T), frist As TimeSpan) As Task(Of T)
        ' This reuses the non-generic timeout. Once that returns, aufgabe has finished, so Result
        ' does not block.
        Await CType(aufgabe, Task).WaitAsync(frist)
        Return aufgabe.Result
    End Function

End Module

Partial Public Class Viewer_Form1
    Private ReadOnly Property DeviceDpi As Integer
        Get
            Using zeichnung = CreateGraphics()
                ' Only the horizontal resolution is used, so the DPI is taken to be the same in
                ' both directions.
                Return CInt(zeichnung.DpiX)
            End Using
        End Get
    End Property
End Class

' Selbst signiertes ECDSA-P-256-Zertifikat mit privatem Schlüssel, als PKCS#12 geladen
Public Class EigenesZertifikat
    Inherits X509Certificate2

    Public Sub New(name As String, jahre As Integer)
        ' The PKCS#12 bytes are protected by an empty password, and the same empty password is
        ' used here to open them.
        MyBase.New(Pkcs12(name, jahre), "", X509KeyStorageFlags.DefaultKeySet)
    End Sub

    Private Shared Function Pkcs12(name As String, jahre As Integer) As Byte()
        Dim zufall As New SecureRandom
        Dim erzeuger As New ECKeyPairGenerator
        ' The key pair is on the P-256 curve (secp256r1).
        erzeuger.Init(New ECKeyGenerationParameters(SecObjectIdentifiers.SecP256r1, zufall))
        Dim paar = erzeuger.GenerateKeyPair
        Dim bauer As New X509V3CertificateGenerator
        ' The serial number is a random 64-bit probable prime, so it is always positive.
        bauer.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.ProbablePrime(64, zufall))
        bauer.SetIssuerDN(New Org.BouncyCastle.Asn1.X509.X509Name(name))
        ' Issuer and subject are the same name, which makes the certificate self-signed.
        bauer.SetSubjectDN(New Org.BouncyCastle.Asn1.X509.X509Name(name))
        ' Validity begins one day in the past, so a peer whose clock runs up to a day behind
        ' already accepts the certificate.
        bauer.SetNotBefore(Now.AddDays(-1))
        bauer.SetNotAfter(Now.AddYears(jahre))
        bauer.SetPublicKey(paar.Public)
        Dim zertifikat = bauer.Generate(New Asn1SignatureFactory("SHA256WITHECDSA", paar.Private, zufall))
        Dim speicher = New Pkcs12StoreBuilder().Build
        ' The private key is stored together with a chain of just this one certificate.
        speicher.SetKeyEntry("FenviLor", New AsymmetricKeyEntry(paar.Private), {New X509CertificateEntry(zertifikat)})
        Using daten As New IO.MemoryStream
            speicher.Save(daten, "".ToCharArray, zufall)
            Return daten.ToArray
        End Using
    End Function

    ' Mono kennt GetCertHashString(HashAlgorithmName) nicht: der Hash über RawData ist derselbe Wert
    Public Overrides Function GetCertHashString(verfahren As HashAlgorithmName) As String
        ' The algorithm is created from its name, for example "SHA256". BitConverter gives
        ' dash-separated hex, and removing the dashes turns bytes 0A 1B into "0A1B".
        Using hash = HashAlgorithm.Create(verfahren.Name)
            Return BitConverter.ToString(hash.ComputeHash(RawData)).Replace("-", "")
        End Using
    End Function
End Class

Public Enum TaskDialogStartupLocation
    CenterScreen
    CenterOwner
End Enum

Public Class TaskDialogIcon
    ''' <summary>
    ''' A single shared instance is created on first use of the type and reused by every page.
    ''' </summary>
    Public Shared ReadOnly Property Warning As New TaskDialogIcon(SystemIcons.Warning.ToBitmap)
    Public ReadOnly Bild As Image
    Public Sub New(bild As Bitmap)
        Me.Bild = bild
    End Sub
End Class

Public Class TaskDialogPage
    Public Property Caption As String
    Public Property Heading As String
    Public Property Text As String
    Public Property Icon As TaskDialogIcon
End Class

' Kleinster Dialog mit Titel, Überschrift, Text und Symbol
Public Class TaskDialog
    Public Shared Sub ShowDialog(besitzer As IWin32Window, seite As TaskDialogPage, ort As TaskDialogStartupLocation)
        Using fenster As New Form With {.Text = seite.Caption, .FormBorderStyle = FormBorderStyle.FixedDialog, .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False,
                .StartPosition = If(ort = TaskDialogStartupLocation.CenterOwner, FormStartPosition.CenterParent, FormStartPosition.CenterScreen)},
              tafel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(12)},
              knopf As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            ' When no icon is set, the PictureBox stays empty.
            tafel.Controls.Add(New PictureBox With {.Image = seite.Icon?.Bild, .SizeMode = PictureBoxSizeMode.AutoSize})
            ' A maximum size of 480 by 0 makes the label wrap at 480 pixels with no limit on its
            ' height.
            tafel.Controls.Add(New Label With {.Text = seite.Heading, .AutoSize = True, .MaximumSize = New Size(480, 0), .Font = New Font(fenster.Font.FontFamily, 12, FontStyle.Bold)})
            tafel.Controls.Add(New Label With {.Text = seite.Text, .AutoSize = True, .MaximumSize = New Size(480, 0)})
            tafel.Controls.Add(knopf)
            fenster.Controls.Add(tafel)
            ' Pressing Enter activates the button, and its DialogResult of OK closes the modal
            ' form.
            fenster.AcceptButton = knopf
            ' This blocks until the form is closed. The Using block then disposes the form, the
            ' panel and the button.
            fenster.ShowDialog(besitzer)
        End Using
    End Sub
End Class
