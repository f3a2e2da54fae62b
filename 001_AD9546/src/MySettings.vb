Option Strict On
Imports System.Configuration

<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Public NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' Synchronized wraps the single shared instance so indexer reads and writes from several
    ''' threads are serialized. The field initializer runs once, on first use of the type, and every
    ''' caller of Default then shares this one object.
    ''' </summary>
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

    ''' <summary>
    ''' This is the only access point for the settings. Changes made through it stay in memory until
    ''' Save is called on it. Only then are they written to the current user's configuration,
    ''' because every property here is user-scoped.
    ''' </summary>
    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            ' Returns the object built by the shared field initializer, so repeated calls hand
            ' back one instance, and a Save on it covers changes made through any caller. Reading
            ' Default loads nothing; the base class pulls stored values from configuration on the
            ' first indexer access.
            Return defaultInstance
        End Get
    End Property

    ''' <summary>
    ''' The four reference values are held as text. The settings layer does no numeric checking, so
    ''' any string given to the setter is returned unchanged by the getter.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("19440000.0")> _
    Public Property RefA() As String
        Get
            ' The indexer returns Object, so Option Strict On requires the explicit CType. The key
            ' must equal the property name. A mismatch throws SettingsPropertyNotFoundException on
            ' read or write.
            Return CType(Me("RefA"), String)
        End Get
        Set(ByVal value As String)
            ' A SettingChanging handler may cancel this assignment. Otherwise the in-memory value
            ' changes and PropertyChanged is raised. Nothing reaches disk here.
            Me("RefA") = value
        End Set
    End Property

    ''' <summary>
    ''' Renaming a property and its key together still orphans values already saved under the old
    ''' name. After such a rename the setting reads back as its default.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("19440000.0")> _
    Public Property RefB() As String
        Get
            ' With nothing saved for RefB, this returns the text "19440000.0". That text uses "."
            ' as its decimal mark, so converting it under a culture whose decimal mark is a comma
            ' will not give 19440000.
            Return CType(Me("RefB"), String)
        End Get
        Set(ByVal value As String)
            ' The Synchronized wrapper locks each indexer call separately. Reading RefB, changing
            ' the text and writing it back is therefore not atomic, and another thread's write in
            ' between can be lost.
            Me("RefB") = value
        End Set
    End Property

    ''' <summary>
    ''' UserScopedSetting stores RefC in the per-user configuration, so each user account keeps its
    ''' own saved value. DebuggerNonUserCode makes the debugger step over these accessors.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("19440000.0")> _
    Public Property RefC() As String
        Get
            ' RefC falls back to the same default text as RefA, RefB and RefD, so before anything
            ' is saved the four references read equal.
            Return CType(Me("RefC"), String)
        End Get
        Set(ByVal value As String)
            ' Reload on the shared instance drops an unsaved assignment like this one and rereads
            ' the stored text. Reset puts RefC, with the other keys, back to its
            ' DefaultSettingValue.
            Me("RefC") = value
        End Set
    End Property

    ''' <summary>
    ''' The DefaultSettingValue text is used only while configuration holds nothing for the key.
    ''' Once a RefD value is saved, the attribute no longer affects what the getter returns.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("19440000.0")> _
    Public Property RefD() As String
        Get
            ' Each reference has its own key, so the text returned for RefD is independent of what
            ' was assigned to RefA, RefB or RefC.
            Return CType(Me("RefD"), String)
        End Get
        Set(ByVal value As String)
            ' PropertyChanged is raised after the new text is stored, so a handler that reads RefD
            ' inside that event already sees the assigned value. The event carries the name
            ' "RefD".
            Me("RefD") = value
        End Set
    End Property

    ''' <summary>
    ''' Numerator and denominator settings all default to 1. Before any save, each num/den pair
    ''' therefore reads as 1 over 1 and no den value is 0. They are text as well, so nothing at this
    ''' layer keeps a saved den from being "0" or non-numeric.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property numRa() As String
        Get
            ' The default "1" is a whole number, but nothing limits a saved numRa to whole
            ' numbers. Integer.TryParse on a saved "2.5" returns False, so the parse a caller
            ' picks decides which texts it can use.
            Return CType(Me("numRa"), String)
        End Get
        Set(ByVal value As String)
            ' numRa and denRa are separate keys. Assigning one does not touch the other, and a
            ' Save writes whatever the pair holds at that moment, even if only one side was
            ' updated.
            Me("numRa") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property numRb() As String
        Get
            ' The Synchronized lock covers the whole instance, so reads of different keys, such as
            ' numRb and numRa, from two threads also wait on each other.
            Return CType(Me("numRb"), String)
        End Get
        Set(ByVal value As String)
            Me("numRb") = value
        End Set
    End Property

    ''' <summary>
    ''' For a String setting the DefaultSettingValue needs no type conversion, so the getter hands
    ''' back exactly the characters "1".
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property numRc() As String
        Get
            Return CType(Me("numRc"), String)
        End Get
        Set(ByVal value As String)
            ' Text is stored as given. A value of "01" or " 1" keeps those characters and differs
            ' from "1" in a string comparison, though Integer.Parse turns each into 1.
            Me("numRc") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property numRd() As String
        Get
            ' Before a save, numRd reads "1", matching the three other reference nums.
            Return CType(Me("numRd"), String)
        End Get
        Set(ByVal value As String)
            ' Like the other nums, this setter leaves the matching den, denRd, untouched.
            Me("numRd") = value
        End Set
    End Property

    ''' <summary>
    ''' The den defaults match the num defaults, so an untouched pair never changes the value it is
    ''' applied to.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property denRa() As String
        Get
            ' No division happens in this class. If a caller parses a saved "0" and divides by it,
            ' VB's / operator returns Double, so 1 / 0 gives Infinity with no exception, while the
            ' integer operator \ throws DivideByZeroException.
            Return CType(Me("denRa"), String)
        End Get
        Set(ByVal value As String)
            ' A SettingChanging handler receives the name "denRa" and the proposed text in its
            ' event arguments, so it can inspect the den before it is stored.
            Me("denRa") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property denRb() As String
        Get
            ' Before any save, denRb reads "1", so numRb over denRb is 1 over 1.
            Return CType(Me("denRb"), String)
        End Get
        Set(ByVal value As String)
            Me("denRb") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property denRc() As String
        Get
            ' The getter goes through the same instance lock as every setter, so a read here waits
            ' while a write to any key is in progress on another thread.
            Return CType(Me("denRc"), String)
        End Get
        Set(ByVal value As String)
            Me("denRc") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property denRd() As String
        Get
            Return CType(Me("denRd"), String)
        End Get
        Set(ByVal value As String)
            ' SettingChanging fires before this write just as for the other keys. A cancelled
            ' change leaves the earlier text in place and raises no PropertyChanged.
            Me("denRd") = value
        End Set
    End Property

    ''' <summary>
    ''' The output default is 32 times the reference default: 622080000.0 / 19440000.0 = 32. Every
    ''' Out setting, a and b alike, shares this default text.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("622080000.0")> _
    Public Property Out0a() As String
        Get
            ' Before any save, Out0a reads "622080000.0". Like the reference texts, it ends in
            ' ".0" and uses "." as the decimal mark.
            Return CType(Me("Out0a"), String)
        End Get
        Set(ByVal value As String)
            ' Nothing in this setter links Out0a to a reference value. Storing a new output text
            ' leaves RefA to RefD as they were.
            Me("Out0a") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("622080000.0")> _
    Public Property Out0b() As String
        Get
            ' Out0b shares Out0a's default, so before any save the two read the same text.
            Return CType(Me("Out0b"), String)
        End Get
        Set(ByVal value As String)
            ' This assignment raises PropertyChanged carrying "Out0b". A listener can therefore
            ' tell it apart from Out0a, even though both start with the same value.
            Me("Out0b") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("622080000.0")> _
    Public Property Out1a() As String
        Get
            ' Out1a starts from the same default text as the Out0 pair.
            Return CType(Me("Out1a"), String)
        End Get
        Set(ByVal value As String)
            ' Calling Reload before Save returns Out1a to its last saved text, or to the default
            ' if none was ever saved.
            Me("Out1a") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("622080000.0")> _
    Public Property Out1b() As String
        Get
            Return CType(Me("Out1b"), String)
        End Get
        Set(ByVal value As String)
            Me("Out1b") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("622080000.0")> _
    Public Property Out2a() As String
        Get
            ' The text is stored unchanged. A value written from a culture that uses a comma as
            ' its decimal mark comes back with that comma.
            Return CType(Me("Out2a"), String)
        End Get
        Set(ByVal value As String)
            ' The new text is held in memory only. When Save is later called it raises
            ' SettingsSaving, and a handler of that event can cancel the write.
            Me("Out2a") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("622080000.0")> _
    Public Property Out2b() As String
        Get
            Return CType(Me("Out2b"), String)
        End Get
        Set(ByVal value As String)
            Me("Out2b") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("622080000.0")> _
    Public Property Out3a() As String
        Get
            ' Out3a and Out3b default to the same text as the other six Out settings.
            Return CType(Me("Out3a"), String)
        End Get
        Set(ByVal value As String)
            Me("Out3a") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("622080000.0")> _
    Public Property Out3b() As String
        Get
            Return CType(Me("Out3b"), String)
        End Get
        Set(ByVal value As String)
            ' All eight Out setters go through the same indexer, so the same SettingChanging and
            ' PropertyChanged sequence applies to each.
            Me("Out3b") = value
        End Set
    End Property

    ''' <summary>
    ''' Same rule as the reference pairs: num and den default to 1, and the value is text that is
    ''' never validated here.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property num0a() As String
        Get
            ' num0a is text, so range limits depend on the parse chosen. A saved "3000000000"
            ' makes Integer.Parse throw OverflowException because it exceeds 2147483647, while
            ' Long.Parse accepts it.
            Return CType(Me("num0a"), String)
        End Get
        Set(ByVal value As String)
            ' num0a and den0a change independently. A reader parsing both while another thread
            ' updates them may see the new num with the old den, because the lock covers one key
            ' access at a time.
            Me("num0a") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property num0b() As String
        Get
            Return CType(Me("num0b"), String)
        End Get
        Set(ByVal value As String)
            Me("num0b") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property num1a() As String
        Get
            ' There is no sign check, so a saved "-1" is returned as is and parses to -1.
            Return CType(Me("num1a"), String)
        End Get
        Set(ByVal value As String)
            Me("num1a") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property num1b() As String
        Get
            Return CType(Me("num1b"), String)
        End Get
        Set(ByVal value As String)
            Me("num1b") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property num2a() As String
        Get
            ' num2a reads "1" until saved. A stored text such as "abc" makes Integer.Parse throw
            ' FormatException, while Integer.TryParse returns False.
            Return CType(Me("num2a"), String)
        End Get
        Set(ByVal value As String)
            Me("num2a") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property num2b() As String
        Get
            Return CType(Me("num2b"), String)
        End Get
        Set(ByVal value As String)
            Me("num2b") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property num3a() As String
        Get
            Return CType(Me("num3a"), String)
        End Get
        Set(ByVal value As String)
            Me("num3a") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property num3b() As String
        Get
            ' The output group holds eight nums and eight dens, one of each per Out setting.
            Return CType(Me("num3b"), String)
        End Get
        Set(ByVal value As String)
            Me("num3b") = value
        End Set
    End Property

    ''' <summary>
    ''' An output den of 1 by default means a quotient, if formed, starts at exactly the num value.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property den0a() As String
        Get
            Return CType(Me("den0a"), String)
        End Get
        Set(ByVal value As String)
            ' A den0a of "0" is stored without complaint. The notes on denRa describe what / and \
            ' then do in a caller.
            Me("den0a") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property den0b() As String
        Get
            Return CType(Me("den0b"), String)
        End Get
        Set(ByVal value As String)
            Me("den0b") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property den1a() As String
        Get
            Return CType(Me("den1a"), String)
        End Get
        Set(ByVal value As String)
            Me("den1a") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property den1b() As String
        Get
            Return CType(Me("den1b"), String)
        End Get
        Set(ByVal value As String)
            Me("den1b") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property den2a() As String
        Get
            ' The text comes back untrimmed, so a value saved with a trailing space keeps it.
            ' Double.Parse allows surrounding white space; string equality does not.
            Return CType(Me("den2a"), String)
        End Get
        Set(ByVal value As String)
            Me("den2a") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property den2b() As String
        Get
            Return CType(Me("den2b"), String)
        End Get
        Set(ByVal value As String)
            Me("den2b") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property den3a() As String
        Get
            Return CType(Me("den3a"), String)
        End Get
        Set(ByVal value As String)
            Me("den3a") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property den3b() As String
        Get
            Return CType(Me("den3b"), String)
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing is accepted, since the setter's type is String. In the same
            ' session the getter then returns Nothing, not "1".
            Me("den3b") = value
        End Set
    End Property

    ''' <summary>
    ''' Path enables are stored as the text "True" or "False", not as Boolean, so readers must parse
    ''' them. The defaults switch on exactly one of each group of four, where letter and digit line
    ''' up: enRa0, enRb1, enRc2 and enRd3 are True, and the other twelve are False.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property enRa0() As String
        Get
            ' Before any save, enRa0 returns the text "True". Boolean.Parse accepts both "True"
            ' and "true", but a plain string comparison of the stored "True" with "true" returns
            ' False.
            Return CType(Me("enRa0"), String)
        End Get
        Set(ByVal value As String)
            ' CStr(True) stores "True" and CStr(False) stores "False". Any other text, such as
            ' "yes", is kept too and later makes Boolean.Parse throw FormatException.
            Me("enRa0") = value
        End Set
    End Property

    ''' <summary>
    ''' Keep the one-per-group default pattern in mind when adding paths, since each group's other
    ''' defaults are False.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property enRa1() As String
        Get
            ' enRa1 reads "False" before any save. Boolean.TryParse on an unparsable text such as
            ' "0" also leaves False, so a caller must check its return value to tell the two cases
            ' apart.
            Return CType(Me("enRa1"), String)
        End Get
        Set(ByVal value As String)
            Me("enRa1") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property enRa2() As String
        Get
            Return CType(Me("enRa2"), String)
        End Get
        Set(ByVal value As String)
            ' Several Ra enables may be "True" at once after saving; nothing in this setter turns
            ' the others off.
            Me("enRa2") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property enRa3() As String
        Get
            Return CType(Me("enRa3"), String)
        End Get
        Set(ByVal value As String)
            Me("enRa3") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property enRb0() As String
        Get
            Return CType(Me("enRb0"), String)
        End Get
        Set(ByVal value As String)
            Me("enRb0") = value
        End Set
    End Property

    ''' <summary>
    ''' This is the single True default in the Rb group.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property enRb1() As String
        Get
            Return CType(Me("enRb1"), String)
        End Get
        Set(ByVal value As String)
            ' Writing CStr(False) here, while enRb0, enRb2 and enRb3 are still at their defaults,
            ' makes every Rb enable read "False".
            Me("enRb1") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property enRb2() As String
        Get
            Return CType(Me("enRb2"), String)
        End Get
        Set(ByVal value As String)
            Me("enRb2") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property enRb3() As String
        Get
            Return CType(Me("enRb3"), String)
        End Get
        Set(ByVal value As String)
            Me("enRb3") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property enRc0() As String
        Get
            ' String.Equals is case-sensitive, so a saved "TRUE" differs from "True" there, though
            ' Boolean.Parse accepts both.
            Return CType(Me("enRc0"), String)
        End Get
        Set(ByVal value As String)
            Me("enRc0") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property enRc1() As String
        Get
            Return CType(Me("enRc1"), String)
        End Get
        Set(ByVal value As String)
            Me("enRc1") = value
        End Set
    End Property

    ''' <summary>
    ''' This is the single True default in the Rc group.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property enRc2() As String
        Get
            Return CType(Me("enRc2"), String)
        End Get
        Set(ByVal value As String)
            ' Writing "False" here turns off the Rc group's default True. enRc0, enRc1 and enRc3
            ' keep their own texts.
            Me("enRc2") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property enRc3() As String
        Get
            Return CType(Me("enRc3"), String)
        End Get
        Set(ByVal value As String)
            Me("enRc3") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property enRd0() As String
        Get
            ' Reading all four Rd enables takes four separate locked calls, so another thread can
            ' change one of them between the reads.
            Return CType(Me("enRd0"), String)
        End Get
        Set(ByVal value As String)
            Me("enRd0") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property enRd1() As String
        Get
            Return CType(Me("enRd1"), String)
        End Get
        Set(ByVal value As String)
            Me("enRd1") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property enRd2() As String
        Get
            Return CType(Me("enRd2"), String)
        End Get
        Set(ByVal value As String)
            Me("enRd2") = value
        End Set
    End Property

    ''' <summary>
    ''' This is the single True default in the Rd group.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property enRd3() As String
        Get
            Return CType(Me("enRd3"), String)
        End Get
        Set(ByVal value As String)
            ' The text goes straight to the indexer with no Boolean check. Storing "1" here is
            ' accepted, and Boolean.Parse later throws FormatException on it.
            Me("enRd3") = value
        End Set
    End Property

    ''' <summary>
    ''' Typed Boolean, unlike the enable settings above. The default text "False" is converted to a
    ''' Boolean when nothing has been saved.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property results() As Boolean
        Get
            ' The base class holds a boxed Boolean for results, and CType unboxes it. With nothing
            ' saved, the default text has already been converted to False.
            Return CType(Me("results"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            ' Only Boolean values reach the indexer through this setter, so the indexer's type
            ' check on assignment passes here.
            Me("results") = value
        End Set
    End Property

    ''' <summary>
    ''' Held as text with default "49.152". Its scale differs from the reference and output
    ''' defaults, so those values cannot be compared with it directly.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("49.152")> _
    Public Property sysclk() As String
        Get
            ' The default "49.152" has three digits after the point. A caller comparing it as text
            ' with "49.1520" sees two different strings.
            Return CType(Me("sysclk"), String)
        End Get
        Set(ByVal value As String)
            ' A Double must be converted to text before it is assigned here under Option Strict
            ' On. CStr(49.152) uses the current culture's decimal mark.
            Me("sysclk") = value
        End Set
    End Property

    ''' <summary>
    ''' A flag held as text, like the path enables. The getter returns the string "True" or "False",
    ''' not a Boolean.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property xtal() As String
        Get
            ' The default is the text "True". In a file with Option Strict On, If My.Settings.xtal
            ' Then does not compile, so the text must be parsed first.
            Return CType(Me("xtal"), String)
        End Get
        Set(ByVal value As String)
            Me("xtal") = value
        End Set
    End Property

    ''' <summary>
    ''' Typed Double, so callers get a number rather than text. The default "50" is the same for all
    ''' four lbw settings.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("50")> _
    Public Property lbwa() As Double
        Get
            ' With nothing saved, lbwa reads 50.0. Nothing here checks a range, so the setter
            ' accepts any Double, including negative values, NaN or infinity, and returns it
            ' unchanged.
            Return CType(Me("lbwa"), Double)
        End Get
        Set(ByVal value As Double)
            ' An Integer passed here widens to Double before it reaches the indexer, so the stored
            ' value always matches the setting type.
            Me("lbwa") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("50")> _
    Public Property lbwb() As Double
        Get
            ' lbwb has its own key, so the four lbw values all start at 50 but change
            ' independently.
            Return CType(Me("lbwb"), Double)
        End Get
        Set(ByVal value As Double)
            Me("lbwb") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("50")> _
    Public Property lbwc() As Double
        Get
            Return CType(Me("lbwc"), Double)
        End Get
        Set(ByVal value As Double)
            Me("lbwc") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("50")> _
    Public Property lbwd() As Double
        Get
            ' Comparing lbwd with = against 50 gives True for the default, since 50 converts to
            ' Double exactly.
            Return CType(Me("lbwd"), Double)
        End Get
        Set(ByVal value As Double)
            Me("lbwd") = value
        End Set
    End Property

    ''' <summary>
    ''' Default True, so a user with no saved settings starts with this flag on.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property lwiz() As Boolean
        Get
            ' lwiz comes back as a real Boolean, so it can drive an If directly, unlike the text
            ' flag xtal.
            Return CType(Me("lwiz"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("lwiz") = value
        End Set
    End Property

    ''' <summary>
    ''' A default of 0 reads the same as a saved 0. The value alone cannot show whether anything was
    ''' ever stored for it.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property _fa() As Double
        Get
            ' The indexer returns a boxed Double, and CType unboxes it. The attribute text "0"
            ' becomes 0.0 the first time this key is read with nothing saved.
            Return CType(Me("_fa"), Double)
        End Get
        Set(ByVal value As Double)
            ' There is no range check, so a negative _fa is stored and read back as given.
            Me("_fa") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
   Public Property _fb() As Double
        Get
            ' _fb and its neighbours are typed Doubles, unlike the reference and output texts, so
            ' callers get numbers without parsing.
            Return CType(Me("_fb"), Double)
        End Get
        Set(ByVal value As Double)
            Me("_fb") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property _fc As Double
        Get
            ' _fc is declared without parentheses after its name, unlike _fa and _fb; in VB that
            ' makes no difference to the property.
            Return CType(Me("_fc"), Double)
        End Get
        Set(ByVal value As Double)
            Me("_fc") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property _fd As Double
        Get
            Return CType(Me("_fd"), Double)
        End Get
        Set(ByVal value As Double)
            Me("_fd") = value
        End Set
    End Property

    ''' <summary>
    ''' Same as the other _f values: 0 is both the default and a storable value.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property _fs() As Double
        Get
            ' _fs is typed Double like _fa to _fd and shares their default of 0.0.
            Return CType(Me("_fs"), Double)
        End Get
        Set(ByVal value As Double)
            Me("_fs") = value
        End Set
    End Property

    ''' <summary>
    ''' Integer selections start at 0. As with the _f values, 0 is both the default and an ordinary
    ''' storable choice.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property _selra() As Integer
        Get
            ' The indexer holds a boxed Integer, which CType unboxes. The attribute text "0"
            ' becomes 0 the first time the key is read with nothing saved.
            Return CType(Me("_selra"), Integer)
        End Get
        Set(ByVal value As Integer)
            ' Any Integer is accepted, including negative numbers; nothing in this setter ties
            ' _selra to a range.
            Me("_selra") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property _selrb() As Integer
        Get
            Return CType(Me("_selrb"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("_selrb") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property _selrc() As Integer
        Get
            Return CType(Me("_selrc"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("_selrc") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property _selrd() As Integer
        Get
            ' Like the other three selections, _selrd reads 0 before any save, so all four start
            ' on the same choice.
            Return CType(Me("_selrd"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("_selrd") = value
        End Set
    End Property

    ''' <summary>
    ''' Both remaining flags default to True and stay on for a user until set to False and saved.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property autoupdate() As Boolean
        Get
            ' autoupdate is typed Boolean, so it can be tested directly in an If without parsing,
            ' unlike the text flags.
            Return CType(Me("autoupdate"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            ' Setting False takes effect in memory at once, but the next run reads True again
            ' unless Save was called after the change.
            Me("autoupdate") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property _dtldinfo() As Boolean
        Get
            Return CType(Me("_dtldinfo"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            ' The setter boxes the Boolean for the indexer. A SettingChanging handler receives it
            ' as Object in NewValue and must cast it.
            Me("_dtldinfo") = value
        End Set
    End Property


End Class

Namespace My
    ''' <summary>
    ''' My.Settings gives the one shared MySettings instance.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module MySettingsProperty
        ''' <summary>
        ''' The property is Friend, so My.Settings is visible only inside this assembly.
        ''' HideModuleName lets code write My.Settings without naming the module.
        ''' </summary>
        Friend ReadOnly Property Settings() As Global.AD9546.MySettings
            Get
                ' This returns the same object as MySettings.Default. A value set through
                ' My.Settings and one set through Default land in one store, and a single Save
                ' writes both.
                Return Global.AD9546.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
