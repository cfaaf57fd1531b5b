' Holds the viewer's settings as plain properties with default values. The System.ComponentModel
' attributes control how a property grid shows them: Category groups the entries, Description
' supplies the help text, Browsable(False) hides an entry, ReadOnly(True) shows a value without
' letting the user edit it, and PasswordPropertyText masks it. Hiding an entry in the grid does
' not stop it from being saved, because every property here is public.
Imports System.ComponentModel

' Einstellungen des Viewers, im Raster angezeigt und als PribeNix.json gespeichert
Public Class Viewer_Einstellungen

    <Category("Bild"), Description("Bildqualität von 1 bis 10, wie am Regler der Leiste eingestellt.")>
    Public Property Qualitaet As Integer = 5
    <Category("Bild"), Description("Das Bild des Clients wird an die Fenstergröße angepasst statt in Originalgröße gezeigt.")>
    Public Property Angepasst As Boolean = True
    <Category("Bild"), Description("Kantenlänge der Bildkacheln in Pixeln, die der Client einzeln schickt.")>
    Public Property Kachel As Integer = 128
    <Category("Bild"), Description("So viele Bilder darf der Client schicken, bevor der Viewer eines als angezeigt meldet.")>
    Public Property BilderUnterwegs As Integer = 3
    <Category("Bild"), Description("Der Client schickt seinen Mauszeiger getrennt vom Bild.")>
    Public Property SenderZeiger As Boolean = True

    ''' <summary>
    ''' The window's position, size and state are hidden from the grid but still stored, so they can
    ''' be restored at the next start.
    ''' </summary>
    <Category("Fenster"), Browsable(False)>
    Public Property FensterX As Integer
    <Category("Fenster"), Browsable(False)>
    Public Property FensterY As Integer
    <Category("Fenster"), Browsable(False)>
    Public Property FensterBreite As Integer
    <Category("Fenster"), Browsable(False)>
    Public Property FensterHoehe As Integer
    <Category("Fenster"), Browsable(False)>
    Public Property FensterMaximiert As Boolean

    <Category("Liste"), Browsable(False)>
    Public Property Favoriten As New List(Of String)
    <Category("Liste"), Browsable(False)>
    Public Property Filter As Integer
    <Category("Liste"), Browsable(False)>
    Public Property Passwoerter As New Dictionary(Of String, String)

    <Category("Verbindung"), Description("Sekunden ohne Antwort, nach denen eine Verbindung als getrennt gilt.")>
    Public Property Zeitlimit As Integer = 30
    <Category("Verbindung"), Description("Sekunden, die der Kunde hat, um die Verbindung anzunehmen.")>
    Public Property AnnahmeFrist As Integer = 60
    ''' <summary>
    ''' With the default of 45000, the ten ports are 45000 through 45009.
    ''' </summary>
    <Category("Verbindung"), Description("Erster von zehn TCP-Ports, auf denen der Viewer auf den Rückruf des Clients wartet.")>
    Public Property ErsterPort As Integer = 45000
    ''' <summary>
    ''' The default is the Windows user name at the moment the settings object is created.
    ''' </summary>
    <Category("Verbindung"), Description("Name, mit dem sich der Viewer beim Kunden meldet.")>
    Public Property SupporterName As String = Environment.UserName
    <Category("Verbindung"), Description("Adresse, unter der Clients im Internet diesen PC erreichen; leer: die vom Vermittlungsserver gesehene.")>
    Public Property EigeneAdresse As String = ""
    ''' <summary>
    ''' Read-only only in the grid, because the code can still set this value.
    ''' </summary>
    <Category("Verbindung"), Description("Wie die Portweiterleitung im Router zuletzt eingerichtet wurde."), [ReadOnly](True)>
    Public Property Weiterleitung As String = ""

    <Category("Aufzeichnung"), Description("Ordner, in dem jede Sitzung als Video aufgezeichnet wird; leer: keine Aufzeichnung.")>
    Public Property AufzeichnungOrdner As String = ""

    ''' <summary>
    ''' The key is masked in the grid but stored like every other string.
    ''' </summary>
    <Category("Lizenz"), Description("Viewer-Schlüssel der Pro-Version; leer: Free, nur Clients im lokalen Netz."), PasswordPropertyText(True)>
    Public Property ViewerSchluessel As String = ""
    <Category("Lizenz"), Description("Vom Vermittlungsserver gemeldete Abfrageabstände."), [ReadOnly](True)>
    Public Property Servermodus As String = ""
    <Category("Lizenz"), Description("Adresse des Vermittlungsservers.")>
    Public Property ServerUrl As String = "https://www.torlevia.at"

End Class
