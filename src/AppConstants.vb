Option Strict On

''' <summary>
''' Fixed settings of the program: the trial limits that DateFromEncoded reads at start-up, the
''' data folders, and the element names and values of the settings file that ReadHistorySettings
''' reads. The settings file is the one SaveConfiguration writes (TalteNexConfig.ConfigFile), so
''' every *Key here is the element name SaveConfiguration writes for that setting, and every *On
''' value is Boolean.ToString() of True, which is how SaveConfiguration stores a Boolean.
''' </summary>
Friend NotInheritable Class AppConstants

    Private Sub New()
    End Sub

    ' The program's expiry date (year, month, day).
    Friend Const ExpiryYear As String = "2029"
    Friend Const ExpiryMonth As String = "12"
    Friend Const ExpiryDay As String = "31"
    ' Length of the trial in days.
    Friend Const TrialDays As String = "30"
    ' Largest file in bytes the trial opens (100 MB), and the size above which some features are
    ' refused once the trial has expired (5 MB).
    Friend Const MaxFileSize As String = "100000000"
    Friend Const MaxBigFileSize As String = "5000000"

    ' Folders below the user's local application data and the common application data folders.
    Friend Const LocalDataFolder As String = "\Garnolor\TalteNex"
    Friend Const CommonDataFolder As String = "\Garnolor"
    ' Below the common data folder; Form1_Load sets the permissions of licenseFolder & "\GarnolorTemp".
    Friend Const TempFolderName As String = "\GarnolorTemp"
    Friend Const LicenseFileName As String = "\TalteNex.lic"

    ' The settings file below LocalAppDataFolder.
    Friend Const HistoryFileName As String = TalteNexConfig.ConfigFile

    Friend Const QuoteCharKey As String = TalteNexConfig.SegmentChar
    Friend Const EncodingKey As String = TalteNexConfig.XmlEncoding
    ' The Encoding.BodyName values that SaveConfiguration writes for the three encodings the
    ' Options dialog offers.
    Friend Const Utf8Value As String = "utf-8"
    Friend Const UnicodeValue As String = "utf-16"
    Friend Const OtherEncodingValue As String = "iso-8859-1"
    Friend Const OtherEncodingName As String = "iso-8859-1"

    Friend Const InsertNewlineKey As String = TalteNexConfig.PreserveSpace
    Friend Const InsertNewlineOn As String = "True"
    Friend Const OptimizeParsingKey As String = TalteNexConfig.OptimizeParse
    Friend Const OptimizeParsingOn As String = "True"
    Friend Const AllowIllegalCharsKey As String = TalteNexConfig.AllowIllegalChars
    Friend Const AllowIllegalCharsOn As String = "True"
    Friend Const AllowUndeclaredEntityKey As String = TalteNexConfig.AllowUndeclaredEntity
    Friend Const AllowUndeclaredEntityOn As String = "True"
    Friend Const ProcessXmlPathsKey As String = TalteNexConfig.ProcessXmlPaths
    Friend Const ProcessXmlPathsOn As String = "True"
    Friend Const ShowXmlPathTooltipKey As String = TalteNexConfig.ShowXmlPathTooltip
    Friend Const ShowXmlPathTooltipOn As String = "True"
    Friend Const ProhibitDtdKey As String = TalteNexConfig.ProhibitDtd
    Friend Const ProhibitDtdOn As String = "True"
    Friend Const IgnoreDtdValidateKey As String = TalteNexConfig.IgnoreDtdValidate
    Friend Const IgnoreDtdValidateOn As String = "True"
    Friend Const ProcessInlineSchemaKey As String = TalteNexConfig.ProcessInlineSchema
    Friend Const ProcessInlineSchemaOn As String = "True"
    Friend Const ProcessSchemaLocationKey As String = TalteNexConfig.ProcessSchemaLocation
    Friend Const ProcessSchemaLocationOn As String = "True"
    Friend Const ProcessIdentityConstraintsKey As String = TalteNexConfig.ProcessIdentityConstraints
    Friend Const ProcessIdentityConstraintsOn As String = "True"
    Friend Const AllowXmlAttributesKey As String = TalteNexConfig.AllowXmlAttributes
    Friend Const AllowXmlAttributesOn As String = "True"
    Friend Const ValidateOnOpenKey As String = TalteNexConfig.IsValidateOnOpen
    Friend Const ValidateOnOpenOn As String = "True"
    Friend Const ShowIntroKey As String = TalteNexConfig.introValue
    Friend Const ShowIntroOn As String = "True"
    ' Read when present; SaveConfiguration does not write them.
    Friend Const ReadOnlyMruKey As String = "ReadOnlyRecentFiles"
    Friend Const MaxRecentFilesKey As String = "MaxRecentFiles"

End Class
