Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.Data.SqlClient

''' <summary>
''' Declares the shared data shapes for the sync: the appointment record returned by
''' ReadAppointmentAsync and ReadOneAppointmentAsync, plus structures for the database connection,
''' licence, planning record, per-calendar result, settings and the current database/user being
''' synced. They hold data only, and other code fills them, with SyncService setting the
''' current-sync values before each calendar. All but AppointmentType are Structures, so assigning
''' one copies its fields and changing the copy leaves the original unchanged.
''' </summary>
Module Structur
    ''' <summary>
    ''' With no explicit values, the members are numbered Normal = 0 through Confidential = 3, so
    ''' anything stored as a number depends on this order.
    ''' </summary>
    Enum AppointmentSensitivity
        Normal
        Personal
        PrivateItem
        Confidential
    End Enum
    ''' <summary>
    ''' Lists of this class are passed to Form1.VisaAppointments. The count from
    ''' ReadOneAppointmentAsync decides whether a calendar is synced at all.
    ''' </summary>
    Public Class AppointmentType
        Public Property Id As String
        Public Property ConvertedId As String
        Public Property Subject As String
        Public Property Body As String
        ''' <summary>
        ''' Start and Slut keep their UTC offset, unlike LastModifiedDateTime, which is a plain
        ''' DateTime.
        ''' </summary>
        Public Property Start As DateTimeOffset
        Public Property Slut As DateTimeOffset
        Public Property IsAllDay As Boolean
        Public Property Location As String
        ''' <summary>
        ''' The class never creates this list, so it stays Nothing until a reader assigns one.
        ''' </summary>
        Public Property Categories As List(Of String)
        Public Property ShowAs As String
        Public Property LastModifiedDateTime As DateTime
        Public Property Sensitivity As AppointmentSensitivity
        Public Property IsOnlineMeeting As Boolean
        Public Property IsRecurring As Boolean

    End Class
    Structure DBConnType
        Public Provider As String
        Public Servername As String
        Public Authentication As Integer
        Public Username As String
        Public Password As String
        Public AccessUsed As Integer
    End Structure
    Structure LicensType
        Public Kund As String
        ''' <summary>
        ''' SyncAllCalendars compares the count of finished calendars to NoTab with &lt;=, so the
        ''' limit is inclusive.
        ''' </summary>
        Public NoTab As Integer
        Public Datum As Date
        Public SyncPrg As String
        Public Checkfel As Boolean
        Public Valid As Boolean
    End Structure
    ''' <summary>
    ''' Holds the columns of a single planning record. SyncAllCalendars resets Person.Uppref to 0
    ''' before each user.
    ''' </summary>
    Structure PersonType
        Public StartDatum As DateTime
        Public SlutDatum As DateTime
        Public KvittDatum As DateTime
        Public Text As String
        Public Tid As Integer
        Public Duration As Integer
        Public Planned As Integer
        Public PlanTid As Integer
        Public PlanModify As Boolean
        Public Aktiv As Integer
        Public Startkl As Integer
        Public Slutkl As Integer
        Public LarmKl As Integer
        Public Helg As Integer
        Public Tabell As String
        Public Post As Integer
        Public Resurs As Integer
        Public Resurser As String
        Public Prioritet As Integer
        Public Repetera As Integer
        Public Deadline As Integer
        Public Uppdrag As Integer
        Public Uppref As Integer
        Public Filter As Integer
        Public Anteckning As String
        Public Dokument As String
        Public ForegAktivitet As String
        Public SerieMS As Boolean
        Public KundRef As Integer
        Public KontaktRef As Integer
        Public SummaryRef As Integer
        Public Disposition As Integer
        Public WBS As String
        Public WBSID As Integer
        Public Parent As Integer
        Public Summary As Integer
        Public Export As Integer
        Public Info1 As String
        Public Info2 As String
        Public Info3 As String
        Public Info4 As String
        Public Info5 As String
        Public Info6 As String
        Public Info7 As String
        Public Info8 As String
        Public Info9 As String
        Public Info10 As String
        Public Info11 As String
        Public OmvMoms As Integer
        Public ROT As Integer
        Public LåsDatum As Boolean
        Public Löpande As Boolean
        Public Kostnad As Double
        Public DebTid As Integer
        Public VerkligTid As Double
        Public VisaTim As Boolean
        Public Dokref As String
        Public Veckodagar As Integer
        Public Intervall As Integer
        Public SerieTyp As Integer
        ''' <summary>
        ''' Date is Visual Basic's name for DateTime, so these fields mix freely with the DateTime
        ''' fields above.
        ''' </summary>
        Public SerieSlut As Date
        Public CreatedTime As Date
        Public LastModTime As Date
        Public EntryID As String
        ''' <summary>
        ''' SyncAllCalendars calls CheckTabellAddColumn with "EventID" for each database before any
        ''' user is synced.
        ''' </summary>
        Public EventID As String
        Public Privat As Integer
        Public Ledig As Integer
        Public TypAvJobb As Integer
        Public Kortare As Integer
        Public Checkbox1 As Integer
        Public checkbox2 As Integer
        Public Checkbox3 As Integer
        Public Checkbox4 As Integer
        Public Avdelning As String
        Public TabellID As String
        Public LastModified As String
        Public Created As String
        Public Signatur As String
        Public BeställtAv As String
        Public Kalender As Integer

        Public MånadTyp As Boolean
        Public MånadSteg As Integer
        Public MånadDag As Integer
        Public Deleted As Boolean
        Public Plats As String
        Public Arbetsorder As String
        Public DateDeadline As Date
        Public ExtSystem As String
        Public Ordernr As String
        Public OrderSerie As Integer
        Public Kompetens As String
        Public Certifikat As String
        Public Prelbokad As Integer
        Public BundleRef As Integer
        Public Milestone As Integer
    End Structure
    ''' <summary>
    ''' The result rows written by SyncCalendar use these field names, storing Start as yyyy-MM-dd
    ''' HH:mm:ss, clearing Slut and Tid, and setting Tabell to the table id.
    ''' </summary>
    Structure ResultType
        Public Start As String
        Public Slut As String
        Public Tid As String
        Public Tabell As String
        Public Status As String
    End Structure
    Structure SettingsType
        Public SyncDuration As Integer
        Public OneWay As Integer
        Public DelOutlook As Integer
        Public BusyStatus1 As Integer
        Public BusyStatus2 As Integer
        ''' <summary>
        ''' Any non-zero value makes SyncAllCalendars pause 10 seconds after each user.
        ''' </summary>
        Public Delay As Integer
        ''' <summary>
        ''' A value of 1 turns on form updates such as the progress bar and lists. StartSynk treats
        ''' 0 as running without a visible form.
        ''' </summary>
        Public VisaPrg As Integer
        Public DataToNote As Integer
        Public DescToNote As Integer
        Public KatSynka As String
        Public KatExcept As String
        Public ArbTidStart As Integer
        Public ArbTidSlut As Integer
        Public TimPerDag As Integer
        Public LogOutlook As Boolean

        Public TypAuth As Integer       'Modern=0  Basic=1
        Public AuthMode As Integer       '0=Aut, 1=Interacrive
        Public UserSynk As String
        Public AliasSynk As String
        Public ClientID As String
        Public TenantID As String
        Public ClientSecret As String
    End Structure
    ''' <summary>
    ''' SyncAllCalendars sets Databas to the current schema, sets both User and TabellID to the
    ''' first field of a user entry, and sets ExchangeID to the second field.
    ''' </summary>
    Structure SynkaType
        Public Databas As String
        Public User As String
        Public TabellID As String
        Public ExchangeID As String
    End Structure
End Module
