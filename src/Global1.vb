Imports Microsoft.Data.SqlClient

''' <summary>
''' Holds the state shared across a sync run. The logging routines read gsPathData, Försök, gsSynka
''' and the cntADD/cntMOD/cntDEL counters from here, so these must be set before those routines are
''' called.
''' </summary>
Module Global1

    Public Felkod As Integer
    Public MemStatus As String
    Public gDEMO As Boolean
    ''' <summary>
    ''' Root folder under which every log routine builds its file paths, such as
    ''' \status\LogLast.txt.
    ''' </summary>
    Public gsPathData As String
    Public gsPathDB As String
    Public Licens As Structur.LicensType
    Public Settings As Structur.SettingsType
    Public Person As Structur.PersonType
    Public cntSynkTab As Integer '--- NoTabeller i en synkning
    Public LogStart As Date
    Public cnt As Integer   '--- Antal synkade per tabell
    ''' <summary>
    ''' LogERR increments this after each successful error write, but only while Försök equals 1.
    ''' </summary>
    Public cntErr As Integer    '--- Antal fel per synkning
    Public cntAll As Integer    '--- Antal synkade per synkkörning
    Public gKeyID As String
    Public gStatus As String
    ''' <summary>
    ''' Along with cntMOD and cntDEL, this is appended as-is to every per-table line LogLast writes,
    ''' so it must hold that table's counts when LogLast is called.
    ''' </summary>
    Public cntADD As Integer
    Public cntMOD As Integer
    Public cntDEL As Integer
    Public giBehörighet As Integer
    ''' <summary>
    ''' An upper bound of 10 gives eleven elements, indices 0 through 10.
    ''' </summary>
    Public sResult(10) As Structur.ResultType
    Public NoItems As Integer
    ''' <summary>
    ''' Starts at 1, so errors are counted from the outset. With any other value LogERR still writes
    ''' errors but no longer adds them to cntErr.
    ''' </summary>
    Public Försök As Integer = 1
    Public sStatus(8) As String
    Public OneUserOnly As Boolean = False
    Public gsAnnanDB As String = ""
    Public DubbelFel As Integer
    Public VisaResultat As Boolean = False
    Public gsDBConn As Structur.DBConnType
    ''' <summary>
    ''' Microsoft Graph's base URL from tidplan.ini, passed to every GraphServiceClient.
    ''' </summary>
    Public gsGraphURL As String
    Public gsSchema As String
    Public gsDBList() As String
    Public gsNamn As String
    ' Lista på postnamn i Postlådan som vi vill synka
    Public ListaKopplade() As String
    Public ListUsers As New List(Of String) 'Lista över användare att synka
    Public DateFrom As Date
    Public DateTo As Date
    Public NamnKategori() As String
    Public AvbrytSynk As Boolean
    Public TabStart As Date
    Public TabSlut As Date
    Public UserNr As Integer

    ' DB conn
    Public myConn As SqlConnection
    Public myConnUpp As SqlConnection
    Public ConnEP As SqlConnection
    Public myCmd As SqlCommand
    Public myReader As SqlDataReader
    Public myReaderUpp As SqlDataReader
    Public LocalData As DataSet
    Public SqlAdapter As SqlDataAdapter
    Public gsSynka As Structur.SynkaType
    Public CurrentAppointment As Structur.AppointmentType

End Module
