Option Strict On

''' <summary>
''' Names used by SaveConfiguration, GetTag, GetVersion, Extendtrialperiod and IsTrialExpired
''' (Form1.4.vb). All of them work on one settings file, so the file names are the same, the
''' element that holds the encrypted trial start tag has one name (trialStartDate, TagNode,
''' TrialStartNode, ConfigFileTag2), and so has the element that holds the installed version
''' (UpgradeDate, VersionNode, UpgradeDateNode, InstalledVersion).
''' The tag is ErrorContainer.TextEncrypt(prefix + short date + suffix), which keeps the length and
''' works only for characters below "p", so the prefixes and the renewal suffix are upper case; the
''' whole tag must stay under 20 characters, or it is never decrypted.
''' </summary>
Friend NotInheritable Class TalteNexConfig

    Private Sub New()
    End Sub

    ' The settings file below LocalAppDataFolder, under every name it is used by.
    Friend Const ConfigFile As String = "\TalteNexConfig.xml"
    Friend Const ConfigFileT As String = ConfigFile
    Friend Const ConfigFileV As String = ConfigFile
    Friend Const ConfigFileE As String = ConfigFile
    Friend Const DataFile As String = ConfigFile
    Friend Const SettingsFile As String = ConfigFile

    Friend Const RunLogFile As String = "\TalteNexRun.log"
    Friend Const RunLogHeader As String = "TalteNex run log"

    ' Element names of the settings file.
    Friend Const RootDocNode As String = "TalteNexSettings"
    Friend Const SegmentChar As String = "QuoteChar"
    Friend Const XmlEncoding As String = "DefaultEncoding"
    Friend Const PreserveSpace As String = "InsertNewline"
    Friend Const OptimizeParse As String = "OptimizeParsing"
    Friend Const AllowIllegalChars As String = "AllowIllegalChars"
    Friend Const AllowUndeclaredEntity As String = "AllowUndeclaredEntity"
    Friend Const ProcessXmlPaths As String = "ProcessXmlPaths"
    Friend Const ShowXmlPathTooltip As String = "ShowXmlPathTooltip"
    Friend Const ProhibitDtd As String = "ProhibitDtd"
    Friend Const IgnoreDtdValidate As String = "IgnoreDtdValidate"
    Friend Const ProcessInlineSchema As String = "ProcessInlineSchema"
    Friend Const ProcessSchemaLocation As String = "ProcessSchemaLocation"
    Friend Const ProcessIdentityConstraints As String = "ProcessIdentityConstraints"
    Friend Const AllowXmlAttributes As String = "AllowXmlAttributes"
    Friend Const IsValidateOnOpen As String = "ValidateOnOpen"
    Friend Const introValue As String = "ShowIntro"
    Friend Const Copyright As String = "Copyright"
    Friend Const TrialPeriod As String = "TrialPeriod"

    ' The installed version ("4510" for 4.5.1.0).
    Friend Const UpgradeDate As String = "Version"
    Friend Const VersionNode As String = UpgradeDate
    Friend Const UpgradeDateNode As String = UpgradeDate
    Friend Const InstalledVersion As String = UpgradeDate

    ' The encrypted trial start tag.
    Friend Const trialStartDate As String = "Tag"
    Friend Const TagNode As String = trialStartDate
    Friend Const TrialStartNode As String = trialStartDate
    Friend Const ConfigFileTag2 As String = trialStartDate

    ' Four-character prefixes before the date: at the first start and after the one-time
    ' extension. Both begin with TrialStart, the upper-case text IsTrialExpired looks for.
    Friend Const StartDate As String = "TNXS"
    Friend Const RenewStartDate As String = "TNXR"
    Friend Const TrialStart As String = "TNX"
    ' Written after the date by the extension: it begins with the space that ends the date and
    ' ends with RenewalProcessed, so a second extension is refused.
    Friend Const RenewalTag As String = " RNW"
    Friend Const RenewalProcessed As String = "RNW"

    Friend Const NotifyExpire As String = "The trial period has already been extended once. It cannot be extended again."
    Friend Const ExtendSuccess As String = "The trial period has been extended."
    Friend Const ExtendUnsuccess As String = "The trial period could not be extended."

End Class
