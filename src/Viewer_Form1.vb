' Holds the state of the viewer window: its toolbar, search, settings and history controls, the
' picture surface and timers, along with the fields for the network connection, router port
' mapping, screen recording, file transfer, clipboard sync, LAN discovery and a low-level keyboard
' hook. The constructor builds the controls through InitializeComponent, and Dispose releases the
' component container before handing off to the base Form. Most fields are plain state that the
' form's event handlers read and write. The concurrent collections are the ones meant to be filled
' from other threads.
Imports System.Collections.Concurrent
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json
Imports Microsoft.Win32
Imports Mono.Nat
Imports Vortice.MediaFoundation

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Viewer_Form1
    Inherits Form
    Implements IMessageFilter

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declaring the controls WithEvents lets handler methods attach through Handles clauses, and
    ''' Friend makes them reachable from other code in the same assembly.
    ''' </summary>
    Friend WithEvents Leiste As FlowLayoutPanel
    Friend WithEvents BtnVerbinden As Button
    Friend WithEvents BtnAlias As Button
    Friend WithEvents BtnLoeschen As Button
    Friend WithEvents BtnTrennen As Button
    Friend WithEvents BtnHorchen As Button
    Friend WithEvents PnlSuche As Panel
    Friend WithEvents LblId As Label
    Friend WithEvents TxtSuche As TextBox
    Friend WithEvents BtnSucheLeer As Button
    Friend WithEvents ChkEinstellungen As CheckBox
    Friend WithEvents ChkVerlauf As CheckBox
    Friend WithEvents Raster As PropertyGrid
    Friend WithEvents Verlauf As PictureBox
    Friend WithEvents Liste As ListBox
    Friend WithEvents LblQualitaet As Label
    Friend WithEvents Regler As TrackBar
    Friend WithEvents LblProzent As Label
    Friend WithEvents OptOriginal As RadioButton
    Friend WithEvents OptAngepasst As RadioButton
    Friend WithEvents SchirmLeiste As Panel
    Friend WithEvents OptSchirm1 As RadioButton
    Friend WithEvents OptSchirm2 As RadioButton
    Friend WithEvents OptSchirmAlle As RadioButton
    Friend WithEvents BtnVollbild As Button
    Friend WithEvents BtnNeustart As Button
    Friend WithEvents Tipp As ToolTip
    Friend WithEvents BlendeTakt As Timer
    Friend WithEvents ListenMenue As ContextMenuStrip
    Friend WithEvents MnuVerbinden As ToolStripMenuItem
    Friend WithEvents MnuAlias As ToolStripMenuItem
    Friend WithEvents MnuLoeschen As ToolStripMenuItem
    Friend WithEvents MnuTrenner As ToolStripSeparator
    Friend WithEvents MnuOrdner As ToolStripMenuItem
    Friend WithEvents MnuAufzeichnungen As ToolStripMenuItem
    Friend WithEvents LeistenMenue As ContextMenuStrip
    Friend WithEvents MnuHandbuch As ToolStripMenuItem
    Friend WithEvents MnuHomepage As ToolStripMenuItem
    Friend WithEvents MnuLizenzen As ToolStripMenuItem
    Friend WithEvents MnuPortTest As ToolStripMenuItem
    Friend WithEvents Lasche As FlowLayoutPanel
    Friend WithEvents LblGriff As Label
    Friend WithEvents BtnVollbildEnde As Button
    Friend WithEvents LblMeldung As Label
    Friend WithEvents Flaeche As Panel
    Friend WithEvents Anzeige As PictureBox
    Friend WithEvents PicKeinBild As PictureBox
    Friend WithEvents PicFortschritt As PictureBox
    Friend WithEvents RollTakt As Timer

    Friend Const Kompatibilitaet As Integer = 4                    'Unveränderbare Protokollstufe
    Friend Const Versionsnummer As Integer = 43                   'Veränderbare Versionsnummer

    ''' <summary>
    ''' A single HttpClient is reused for every request of this form, and any call running longer
    ''' than ten seconds is cancelled with a TaskCanceledException.
    ''' </summary>
    Private ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(10)}
    Private Const UpdateOrdner As String = "https://www.downloads.example/download/"
    Private Const UpdateDatei As String = "PribeNix.exe"                    'Updates immer hier im Viewer-Format
    ''' <summary>
    ''' The settings file sits directly in the user's roaming AppData folder, alongside the
    ''' VorschauOrdner directory of the same base name.
    ''' </summary>
    Private ReadOnly Datei As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PribeNix.json")
    Private Einstellungen As New Viewer_Einstellungen
    Private ZielId, ZielName As String
    ''' <summary>
    ''' The same count is also passed to the certificate constructor below, so changing it affects
    ''' both the router mappings and the certificate.
    ''' </summary>
    Private Const AnzahlPorts As Integer = 10                'Anzahl Portweiterleitungen pro Gerät im Router
    Private Lauscher As TcpListener
    Private Verbindung As TcpClient
    Private Router As INatDevice
    ''' <summary>
    ''' A ConcurrentDictionary keyed by IPAddress lets discovered NAT devices be added from callback
    ''' threads without an explicit lock.
    ''' </summary>
    Private ReadOnly VorRouter As New ConcurrentDictionary(Of IPAddress, INatDevice)
    Private Schreiber As BinaryWriter
    'Zertifikat erzeugen (muss PFX-Format sein, ansonsten geht Windows-Export nicht)
    Private ReadOnly Zertifikat As X509Certificate2 = New EigenesZertifikat("CN=FenviLor Viewer", AnzahlPorts)
    Private SitzungsCode As String
    Private Getrennt As Boolean
    Private UeberRelay As Boolean                   'Weiß, über welche Route wir verbinden
    Private SchirmBereiche() As Rectangle
    Private Bildschirm, OriginalBreite, OriginalHoehe As Integer
    Private FensterVorVollbild As FormWindowState
    Private Neustart As Boolean
    Private Blende As Integer
    Private Ausblenden As Boolean
    ''' <summary>
    ''' Cursor images are cached by a Long key, so each shape is loaded only once and reused
    ''' afterwards.
    ''' </summary>
    Private ReadOnly ZeigerFormen As New Dictionary(Of Long, Image)                 'Von Windows geladen
    Private ZeigerBild As Image
    Private ZeigerOrt As Point
    Private ReadOnly Beschriftungen As New Dictionary(Of ButtonBase, String)        'Aktive Icon-Beschriftung speichern
    Private Aufzeichnung As IMFSinkWriter
    Private ReadOnly AufzeichnungUhr As New Stopwatch
    Private AufzeichnungNaechstes As Long
    Private AufzeichnungRate, AufzeichnungBreite, AufzeichnungHoehe As Integer
    Private AufzeichnungGeaendert As Boolean
    Private BilderAngezeigt As Integer
    Private DateiVerbindung As TcpClient                    'Separate Dateiübertragungs-Verbindung
    Private DateiKanal As BinaryWriter
    ''' <summary>
    ''' Starting with an already completed task means the transfer can be awaited or chained before
    ''' any file has been sent, with no Nothing check.
    ''' </summary>
    Private Uebertragung As Task = Task.CompletedTask
    Private DateiStatus As String = ""
    Private DateiAbbruch As Boolean
    ''' <summary>
    ''' Windows raises this counter on every clipboard change. Comparing it with ZwischenablageStand
    ''' tells whether the clipboard has changed since that value was stored.
    ''' </summary>
    <DllImport("user32.dll")> Private Shared Function GetClipboardSequenceNumber() As UInteger : End Function      'Zugriff auf user32.dll, Zwischenablage-Zähler auslesen
    ''' <summary>
    ''' Pending confirmations are queued first in, first out. The thread-safe queue lets one thread
    ''' enqueue while another completes the sources.
    ''' </summary>
    Private ReadOnly Zusagen As New ConcurrentQueue(Of TaskCompletionSource(Of Boolean))
    Private VGeschluckt As Boolean
    Private SenderKopie As Boolean
    ''' <summary>
    ''' Each entry pairs a window handle with a text. Unlike Zusagen, this is a plain Queue without
    ''' built-in thread safety.
    ''' </summary>
    Private ReadOnly Erwartet As New Queue(Of (Handle As IntPtr, Text As String))   'Eigene Einträge merken
    Private ZwischenablageStand As UInteger
    Private Clients As JsonElement                          'Liste der Clients auf der Empfängerseite
    Private ClientAnzahl As Integer
    Private Const LanPort As Integer = 44999
    ''' <summary>
    ''' Each answer is stored with the time it arrived, so an entry's age can be worked out from
    ''' Erhalten.
    ''' </summary>
    Private ReadOnly Lokale As New Dictionary(Of String, (Antwort As JsonElement, Erhalten As Date))
    Private LanWunsch() As Byte
    Private ZielLokal As Boolean
    Private Const HorchDauer As Integer = 180
    ''' <summary>
    ''' The listening window is fixed when the form object is created. For example, a form built at
    ''' 10:00:00 gets HorchenBis = 10:03:00, using local time from Now.
    ''' </summary>
    Private HorchenBis As Date = Now.AddSeconds(HorchDauer)
    Private ListenAbstand As Integer = 3
    Private Const FreeHinweis As String = "Verbindungen über das Internet gibt es nur in FenviLor Pro und Enterprise." + vbCrLf + vbCrLf +
            "FenviLor Free verbindet nur mit Computern im selben lokalen Netz. Mit " +
            "Pro verbinden Sie sich über das Internet, wenn Ihr Router eine " +
            "Portweiterleitung zu diesem PC einrichtet (öffentliche, nicht " +
            "unbedingt fixe IP-Adresse nötig). Mit Enterprise zusätzlich über " +
            "unseren österreichischen Relay-Server, auch ohne Portweiterleitung, etwa " +
            "hinter Glasfaser-Modems oder Mobilfunk." + vbCrLf + vbCrLf +
            "Eine Vorführversion schalten wir Ihnen gerne für einige Tage frei: www.produkt.example"
    ''' <summary>
    ''' Registry.GetValue returns the "" default when the MachineGuid value is missing but the key
    ''' exists, and Nothing when the key itself is absent.
    ''' </summary>
    Private ReadOnly Installation As String = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Cryptography", "MachineGuid", "")       'Eindeutige Installations-ID
    Private ReadOnly VorschauOrdner As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PribeNix")
    Private ReadOnly Vorschau As New Dictionary(Of String, Image)       'Empfangene Raster-Bilder
    Private ReadOnly Bekannt As New HashSet(Of String)
    Private FilterPunkte() As ToolStripMenuItem
    Private SymbolGeklickt As Boolean                'Ob ein Symbol geklickt wurde
    ''' <summary>
    ''' The fonts and the centred StringFormat are created once and kept in fields, so repeated
    ''' painting does not allocate new GDI objects.
    ''' </summary>
    Private ReadOnly IdSchrift As New Font("Segoe UI", 14, FontStyle.Bold)
    Private ReadOnly FettSchrift As New Font("Segoe UI", 9.75, FontStyle.Bold)
    Private ReadOnly SymbolSchrift As New Font("Segoe MDL2 Assets", 12)
    Private ReadOnly MitteText As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
    Private ReadOnly Tuerkis As Color = Color.FromArgb(0, 178, 190)
    ''' <summary>
    ''' A value of -1 means the pointer is over no tile, since valid tile indices start at 0.
    ''' </summary>
    Private MausKachel As Integer = -1                                              'Aktuell angepeilte Kachel unterm Mauszeiger merken
    Private ReadOnly EiligIds As New HashSet(Of String)
    Private Fortschritt As Double
    Private FortschrittText As String = ""
    Private ReadOnly VerlaufLinks As Color = Color.FromArgb(120, 212, 219)
    Private ReadOnly TuerkisSchrift As Color = Color.FromArgb(0, 152, 162)
    Private ReadOnly Messwerte As New List(Of Double())
    ''' <summary>
    ''' These imports install and remove a Windows hook. SetWindowsHookEx returns a handle, kept in
    ''' HakenGriff, which UnhookWindowsHookEx needs later, and CallNextHookEx passes events on down
    ''' the hook chain.
    ''' </summary>
    <DllImport("user32.dll")> Private Shared Function SetWindowsHookEx(art As Integer, haken As TastaturHaken, modul As IntPtr, thread As UInteger) As IntPtr : End Function
    <DllImport("user32.dll")> Private Shared Function UnhookWindowsHookEx(haken As IntPtr) As Boolean : End Function
    <DllImport("user32.dll")> Private Shared Function CallNextHookEx(haken As IntPtr, code As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr : End Function
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)> Private Shared Function GetModuleHandle(name As String) As IntPtr : End Function
    <DllImport("user32.dll")> Private Shared Function GetAsyncKeyState(taste As Integer) As Short : End Function
    ''' <summary>
    ''' The delegate is held in a ReadOnly field so the garbage collector cannot reclaim it while
    ''' native code still calls it through the installed hook. Passing a temporary delegate instead
    ''' could crash on a later key event.
    ''' </summary>
    Private ReadOnly Haken As New TastaturHaken(AddressOf TasteLokal)
    Private HakenGriff As IntPtr
    ''' <summary>
    ''' Passing Nothing as the rectangle array invalidates the whole client area of the window.
    ''' </summary>
    <DllImport("user32.dll")> Private Shared Function InvalidateRect(fenster As IntPtr, bereich() As Integer, loeschen As Boolean) As Boolean : End Function

    ''' <summary>
    ''' InitializeComponent must run first here, because the WithEvents fields stay Nothing until it
    ''' has created and wired the controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Diese Methode überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base Form is still disposed even if disposing the
        ' component container throws.
        Try
            ' The container is released only when disposing explicitly, not from finalisation, and
            ' only if it was ever created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
