''' <summary>
''' The values TRegAccess keeps, each stored under its member name.
''' </summary>
Public Enum ERegVerLib
    PaidFor
    IdOfLastNewsRecieved
    NewstVersionKnown
    UnDealtwithUpdate
    dateInstalationDate
    RegistrationDealtwith
    DateLastUpdated
    NeverCheckForNews
    AutoNewsCheck
    RegistratinId
    FeatureFlags
    NumDocsCreated
    NumRun
    TotalSessionTime
End Enum

''' <summary>
''' Where a registering user heard of the product; sent as an integer.
''' </summary>
Public Enum EReferedFrom
    None = 0
    PersonalRecomendation
    Google
    OtherSearchEngine
    DownloadSite
    LinkFromOtherWebPage
End Enum

Namespace Registration
    Public Enum EDownloadReason
        None
    End Enum
End Namespace

Namespace Questionaire
    ''' <summary>
    ''' Why a product was uninstalled; sent as an integer.
    ''' </summary>
    Public Enum ERejectionReason
        None = 0
        CouldntUnderstandIt
        DidntHaveOneOrMoreSpecificFeaturesThatIWanted
        DontHaveAnApplicationForIt
        NotConfidentOfItsReliability
        NotWhatIExpected
        TooExpensive
        DevloperConcernes
        Other
    End Enum

    ''' <summary>
    ''' The features a session used, one bit each; stored and sent as an Int32.
    ''' </summary>
    <Flags()> _
    Public Enum FWaspPadFeatureFlags As Integer
        None = 0
        kuiDemandOnlineHelp = 1
        AmNoder = 2
        Insert_link = 4
        Insert_clip = 8
        Insert_picture = 16
        Insert_checkbox = 32
        Sort = 64
        Move_node = 128
        Resize = 256
        Find = 512
        ChangeFocus = 1024
        PrintNotes = 2048
        LoadDefault = 4096
        AllwaysOnTop = 8192
        Undo = 16384
        HelpIndex = 32768
        Zoom = 65536
    End Enum
End Namespace
