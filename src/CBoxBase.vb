' Defines the abstract base for each CAD function module: derived classes supply the name,
' description, group and enabled flag and implement initAssembly and executeFunction against a
' Bricscad document. The base holds the user-editable settings, raising ValuesChanged when most of
' them change, and derives from overridable flags the tree-node colours, the tooltip text and the
' ribbon icon path. Activation is checked once per instance through an external registration call,
' with a shared flag that can unlock modules carrying one specific ID. Copies are made by an XML
' round trip, where the deserializers find the concrete class by scanning the exported types of
' the installed assemblies.
Imports TORTERIO.CBox.CBoxToolsCAD
Imports System.ComponentModel
Imports System.Xml.Serialization

<Serializable()> Public MustInherit Class CBoxBase
    Public Shared pTreeNodeColor_DllUnavailable_Color As Color = Color.Red

    <Browsable(False), XmlIgnore(), Category("Global")>
    Public MustOverride ReadOnly Property AcScriptItemName As String
    <Browsable(False), XmlIgnore(), Category("Global")>
    Public MustOverride ReadOnly Property AcScriptItemDescription As String
    <Browsable(False), XmlIgnore(), Category("Global")>
    Public MustOverride ReadOnly Property AcScriptItemGroupName As String
    <Browsable(False), XmlIgnore(), Category("Global")>
    Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean
    Public MustOverride Function initAssembly(ByVal Path As String) As Boolean
    Public MustOverride Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean

    ''' <summary>
    ''' Shared by every instance and Nothing at start, so InitReportElements has to run before
    ''' anything is added, and again after each ClearReportElements.
    ''' </summary>
    Public Shared ReportElements As List(Of CheckResult) = Nothing

    ''' <summary>
    ''' This initializer also runs during base construction and copies AcScriptItemName once,
    ''' before the name field below, which starts from it.
    ''' Overriding only AcScriptItemName later does not change this value.
    ''' </summary>
    <Browsable(False), XmlIgnore(), Category("Global")>
    Public Overridable ReadOnly Property AcScriptItemName_DISPLAY As String = AcScriptItemName

    'basic editable config-data that should be stored in INI file and reloaded after reset-INI-file from templates
    Private pUserDef_FunctionName As String = AcScriptItemName_DISPLAY
    ''' <summary>
    ''' Base field initializers run before the derived constructor body, so this calls the derived
    ''' AcScriptItemDescription while the derived fields still hold their default values. An
    ''' override must not depend on derived constructor state.
    ''' </summary>
    Private pUserDef_FunctionDescription As String = AcScriptItemDescription
    Private pUserDef_FunctionTreeIconImageSmall As Image = Nothing
    Private pUserDef_FunctionTreeIconImageLarge As Image = Nothing
    Private pUserDef_RibbonIconSizeLarge As Boolean = True
    Private pUserDef_FunctionEnabled As Boolean = True
    Private pDialogsEnabled As Boolean = False 'default display dialogs is disabled
    ''' <summary>
    ''' A public field, so XmlSerializer writes it and the clone made by cloneMe keeps it.
    ''' </summary>
    Public GridRowIndex As Integer = 0

    <Browsable(False), XmlIgnore(), Category("Global")>
    Public Overridable ReadOnly Property ModuleLimitedToCompanies As String = "*"

    ''' <summary>
    ''' Marked XmlIgnore, so an instance produced by cloneMe starts untested and repeats the
    ''' activation check.
    ''' </summary>
    <XmlIgnore()> <Category("Global"), Browsable(False)>
    Public pActivationTested As Boolean = False
    <XmlIgnore()> <Category("Global"), Browsable(False)>
    Public pIsActivated As Boolean = False

    <Browsable(False)>
    Public Overridable ReadOnly Property isActive() As Boolean
        Get
            Return False
        End Get
    End Property

    <Browsable(False)>
    Public Overridable ReadOnly Property isOutdated() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable Function AcScriptItemDescriptionsLong() As String
        Return AcScriptItemDescription
    End Function

    <Browsable(False)>
    <XmlIgnore()>
    Public Overridable ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "undefined"
        End Get
    End Property

    <Browsable(False)>
    <XmlIgnore()>
    Public Overridable ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "undefined"
        End Get
    End Property

    'FOR DEVELOPER ONLY, USED FOR VERSION-INFO in DRAWINGS, USED to date version info in some DWG data
    <Browsable(True), [ReadOnly](True), XmlIgnore(), Category("Global")>
    Public Property LoadTimeNODE As Long
        Get
            Return pLoadTimeNODE
        End Get
        Set(value As Long)
            pLoadTimeNODE = value
        End Set
    End Property
    Private pLoadTimeNODE As Long


    <Browsable(False), XmlIgnore(), Category("Global")>
    Public Overridable ReadOnly Property TreeNodeColor() As Color
        Get
            ' Later checks overwrite earlier ones, so the priority runs outdated, then missing
            ' base software, then customer, then non-free, then default. Example: a non-free,
            ' customer-specific module gets Blue, and gets Gray if it is also outdated.
            Dim retCol As Color = pTreeNodeColor_Default
            If isFree = False Then retCol = pTreeNodeColor_NoneFree
            If isCustomerSpecific Then retCol = pTreeNodeColor_Customer
            If isMissingBaseSoftware Then retCol = pTreeNodeColor_BlockedByMissingBaseSoftware
            If isOutdated Then retCol = pTreeNodeColor_Outdated
            Return retCol
        End Get
    End Property

    <Browsable(False), XmlIgnore(), Category("Global")>
    Public Overridable ReadOnly Property TreeNodeBackgroundColor() As Color
        Get
            Dim retCol As Color
            ' Only the enabled flag picks the background; licensing and outdated state affect only
            ' the text colour.
            If UserDef_FunctionEnabled Then
                retCol = pTreeNodeColor_FunctionEnabledBackground
            Else
                retCol = pTreeNodeColor_FunctionDisabledBackground
            End If
            Return retCol
        End Get
    End Property


    ''' <summary>
    ''' Shared across all instances, so changing the public Outdated colour recolours every outdated
    ''' node.
    ''' </summary>
    Private Shared pTreeNodeColor_Default As Color = Color.FromKnownColor(KnownColor.WindowText)
    Private Shared pTreeNodeColor_Customer As Color = Color.Blue
    Private Shared pTreeNodeColor_NoneFree As Color = Color.LightSeaGreen
    Private Shared pTreeNodeColor_BlockedByMissingBaseSoftware As Color = Color.OrangeRed
    Public Shared pTreeNodeColor_Outdated As Color = Color.Gray
    Private Shared pTreeNodeColor_FunctionEnabledBackground As Color = Color.White
    Private Shared pTreeNodeColor_FunctionDisabledBackground As Color = Color.FromArgb(255, 220, 205)

    ''' <summary>
    ''' Builds the text from the description, the assembly display name and one licence note, then
    ''' adds an outdated note if that applies. German text is chosen when the locale code starts
    ''' with "DE".
    ''' </summary>
    Public Overridable Function TreeNodeTooltip(ByRef ASM As System.Reflection.Assembly) As String
        Dim ttip As String = AcScriptItemDescription
        ' GetName().ToString gives the full assembly display name, including version and culture,
        ' not only the simple name.
        ttip &= vbNewLine & vbNewLine & ASM.GetName.ToString
        ' The customer-specific branch takes precedence, so a customer module never shows the fee
        ' or free note, even when it is not free.
        If isCustomerSpecific Then
            If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                ttip &= vbNewLine & vbNewLine & "Individual-Entwicklung für bestimmte Kundenworkflows."
            Else
                ttip &= vbNewLine & vbNewLine & "Individual developed function for customer specific workflows."
            End If
        ElseIf (isFree = False) Then
            If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                ttip &= vbNewLine & vbNewLine & "Kostenpflichtige Funktion, diese steht für einen Testzeitraum kostenfrei zur Verfügung, danach bitte Kontakt aufnehmen mit ==> " & CBoxConstants.TORTERIOActivationEMail
            Else
                ttip &= vbNewLine & vbNewLine & "Fee based module/function. This module can be used for a trial period, after the trial period please contact ==> " & CBoxConstants.TORTERIOActivationEMail
            End If
        Else
            If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                ttip &= vbNewLine & vbNewLine & "Kostenfreies Modul (Registierung kann erforderlich sein)"
            Else
                ttip &= vbNewLine & vbNewLine & "Module free to use (Registration may be required)"
            End If
        End If
        If isOutdated() Then
            If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                ttip &= vbNewLine & vbNewLine & "Funktion veraltet, neue Version (gleicher Funktionsname) mit erweiterter Funktionalität vorhanden"
            Else
                ttip &= vbNewLine & vbNewLine & "Function is outdated, please use newer version (same function-name) with more functionality."
            End If
        End If
        Return ttip
    End Function

    Private Shared pLanguageCodeShort As String = ""
    Public Shared ReadOnly Property LanguageCodeShort As String
        Get
            ' The locale is read from the CAD system variable on first use and cached. If that
            ' read returns an empty string, the variable is queried again on the next call.
            If pLanguageCodeShort = "" Then pLanguageCodeShort = Bricscad.ApplicationServices.Application.GetSystemVariable("LOCALE").ToString
            Return pLanguageCodeShort
        End Get
    End Property
    Private Shared pLanguageCodeAsInt As Integer = -1
    Public Shared ReadOnly Property LanguageCodeAsInt As Integer
        Get
            If pLanguageCodeAsInt < 0 Then
                ' Only the first two characters count. A code starting with "de" in any case gives
                ' 1, and anything else, including an empty code, gives 0. The result is cached
                ' after the first read.
                Select Case Left(LanguageCodeShort.ToUpper, 2)
                    Case "DE"
                        pLanguageCodeAsInt = 1
                    Case Else
                        pLanguageCodeAsInt = 0
                End Select
            End If
            Return pLanguageCodeAsInt
        End Get
    End Property


    ''' <summary>
    ''' Raised with the property name and the old and new values. Names do not always match the
    ''' property: both icon sizes report "UserDef_FunctionTreeIconImage", and the enabled flag
    ''' reports "UserDef_FunctionEnableDisable".
    ''' </summary>
    Public Event ValuesChanged(ByVal PropName As String, ByVal OldValue As Object, ByVal NewValue As Object)

    <Browsable(True)>
    <DisplayName("Function Name")>
    <Description("Name of the function")>
    <Category("Function")>
    Public Property UserDef_FunctionName() As String
        Get
            Return pUserDef_FunctionName
        End Get
        Set(value As String)
            ' Characters refused in a function name: backslash, pipe, semicolon, double quote,
            ' apostrophe, equals, asterisk, question mark and angle brackets.
            Dim invalidChar As String = "\|;" & Chr(34) & "'=*?<>"
            ' Whitespace-only input shows a message box and leaves the current name unchanged.
            If value.Trim.Length = 0 Then MsgBox("Function Name has to be defined, empty name is not allowed.") : Exit Property
            If value.IndexOfAny(invalidChar.ToCharArray) >= 0 Then
                ' Frame 0 is this setter, frame 1 its direct caller, and frame 2 the caller's
                ' caller, so the name test applies two levels up. Example: a method named
                ' ImportUserConfig becomes "IMPORTUSERCONFIG", which matches the Like pattern.
                Dim CallerFuncName As String = New System.Diagnostics.StackTrace().GetFrames()(2).GetMethod().Name.ToUpper
                If CallerFuncName Like "IMPORT*CONFIG*" Then
                    ' On the import path only apostrophes are stripped, and any other listed
                    ' character stays in the stored name.
                    Dim newName As String = value.Trim.Replace("'", "")
                    If newName <> pUserDef_FunctionName Then
                        Dim oldName As String = pUserDef_FunctionName
                        pUserDef_FunctionName = newName
                        value = newName
                        RaiseEvent ValuesChanged("UserDef_FunctionName", oldName, pUserDef_FunctionName)
                    End If
                Else
                    ' Outside the import path a name with listed characters is rejected with a
                    ' message, and the stored name stays unchanged.
                    MsgBox("Function Name:" & vbNewLine & value & vbNewLine & "contains invalid characters (not allowed: " & Chr(39) & invalidChar & Chr(39) & ").")
                End If
                Exit Property
            End If
            ' The comparison uses the trimmed value, so setting " Foo " when the name is "Foo"
            ' raises no event.
            If value.Trim <> pUserDef_FunctionName Then
                Dim oldName As String = pUserDef_FunctionName
                pUserDef_FunctionName = value.Trim
                RaiseEvent ValuesChanged("UserDef_FunctionName", oldName, pUserDef_FunctionName)
            End If
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Function Description")>
    <Description("Detailed description of the function")>
    <Category("Global")>
    Public Property UserDef_FunctionDescription() As String
        Get
            Return pUserDef_FunctionDescription
        End Get
        Set(value As String)
            ' Trims before comparing, like the name setter, but applies no character or emptiness
            ' checks.
            If value.Trim <> pUserDef_FunctionDescription Then
                Dim oldDesc As String = pUserDef_FunctionDescription
                pUserDef_FunctionDescription = value.Trim
                RaiseEvent ValuesChanged("UserDef_FunctionDescription", oldDesc, pUserDef_FunctionDescription)
            End If
        End Set
    End Property

    <Browsable(True)>
    <XmlIgnore()>
    <DisplayName("Function Tree-IconImage small")>
    <Description("Icon for function/node in tree")>
    <Category("Global")>
    <Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overridable Property UserDef_FunctionTreeIconImageSmall() As Image
        Get
            Return pUserDef_FunctionTreeIconImageSmall
        End Get
        Set(value As Image)
            ' There is no equality check here, so assigning the same image still raises
            ' ValuesChanged.
            Dim oldImage As Image = pUserDef_FunctionTreeIconImageSmall
            pUserDef_FunctionTreeIconImageSmall = value
            RaiseEvent ValuesChanged("UserDef_FunctionTreeIconImage", oldImage, pUserDef_FunctionTreeIconImageSmall)
        End Set
    End Property

    <Browsable(True)>
    <XmlIgnore()>
    <DisplayName("Function Tree-IconImage large")>
    <Description("Icon for function/node in tree (preview popup")>
    <Category("Global")>
    <Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Overridable Property UserDef_FunctionTreeIconImageLarge() As Image
        Get
            Return pUserDef_FunctionTreeIconImageLarge
        End Get
        Set(value As Image)
            Dim oldImage As Image = pUserDef_FunctionTreeIconImageLarge
            pUserDef_FunctionTreeIconImageLarge = value
            RaiseEvent ValuesChanged("UserDef_FunctionTreeIconImage", oldImage, pUserDef_FunctionTreeIconImageLarge)
        End Set
    End Property

    <Browsable(True)>
    <DefaultValue(True)>
    <DisplayName("Ribbon-IconSize Large")>
    <Description("Size of icon in the ribbon, true for large, false for small")>
    <Category("Global")>
    Public Overridable Property UserDef_RibbonIconSizeLarge() As Boolean
        Get
            Return pUserDef_RibbonIconSizeLarge
        End Get
        Set(value As Boolean)
            ' Also raises the event even when the value is unchanged.
            Dim oldValue As Boolean = pUserDef_RibbonIconSizeLarge
            pUserDef_RibbonIconSizeLarge = value
            RaiseEvent ValuesChanged("UserDef_RibbonIconSizeLarge", oldValue, pUserDef_RibbonIconSizeLarge)
        End Set
    End Property

    Private pRibbonIconFilename As String = ""
    Private pRibbonIconFilenameEvaluated As Boolean = False
    Public Shared pRibbonIconsFolder As String = ""
    Public Shared pRibbonIconsFolderValid As Boolean = False
    Public Shared pRibbonIconsFolderEvaluated As Boolean = False
    <Browsable(True)>
    <XmlIgnore()>
    <DisplayName("Ribbon-IconFilename")>
    <Description("Filename of the ribbon icon image (without size like _16x16 or _32x32")>
    <Category("Global")>
    Public Overridable ReadOnly Property UserDef_RibbonIconFilename() As String
        Get
            ' Shared state, so the folder lookup runs once per process for all instances. A
            ' missing folder is never checked again.
            If pRibbonIconsFolderEvaluated = False Then
                ' The folder is resolved as ICONS next to the application directory, one level up.
                Dim iconsFolder As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "..\ICONS")
                If My.Computer.FileSystem.DirectoryExists(iconsFolder) Then
                    pRibbonIconsFolder = iconsFolder
                    pRibbonIconsFolderValid = True
                End If
                pRibbonIconsFolderEvaluated = True
            End If
            ' Each instance resolves its own file name at most once, and only when the shared
            ' folder exists. Otherwise the property returns "".
            If (pRibbonIconsFolderValid = True) AndAlso (pRibbonIconFilenameEvaluated = False) Then
                ' Example: class TORTERIO.CBox.AcScriptObjects_Line gives LINE, so the files
                ' looked for are CBOX_LINE_16x16.png and CBOX_LINE_32x32.png. The upper-casing
                ' makes the prefix match case-insensitive.
                Dim iconName As String = DrawFuncClass.ToUpper.Replace("TORTERIO.CBOX.ACSCRIPTOBJECTS_", "")
                Dim f16 As String = My.Computer.FileSystem.CombinePath(pRibbonIconsFolder, "CBOX_" & iconName & "_16x16.png")
                Dim f32 As String = My.Computer.FileSystem.CombinePath(pRibbonIconsFolder, "CBOX_" & iconName & "_32x32.png")
                If My.Computer.FileSystem.FileExists(My.Computer.FileSystem.CombinePath(pRibbonIconsFolder, f16)) _
                    AndAlso My.Computer.FileSystem.FileExists(My.Computer.FileSystem.CombinePath(pRibbonIconsFolder, f32)) Then
                    ' The stored path drops the size suffix, so callers add "_16x16" or "_32x32"
                    ' themselves.
                    pRibbonIconFilename = My.Computer.FileSystem.CombinePath(pRibbonIconsFolder, f16.Replace("_16x16", ""))
                End If
                pRibbonIconFilenameEvaluated = True
            End If
            Return pRibbonIconFilename
        End Get
    End Property

    <Browsable(True)>
    <DefaultValue(True)>
    <DisplayName("Active")>
    <Description("Defines if that function should be activated or it is disabled")>
    <Category("Global")>
    Public Property UserDef_FunctionEnabled() As Boolean
        Get
            Return pUserDef_FunctionEnabled
        End Get
        Set(value As Boolean)
            ' The early exit guarantees the value really changed, which is why the event can pass
            ' Not value as the old value.
            If pUserDef_FunctionEnabled = value Then Exit Property
            pUserDef_FunctionEnabled = value
            RaiseEvent ValuesChanged("UserDef_FunctionEnableDisable", Not value, value)
        End Set
    End Property

    <Browsable(True)>
    <[ReadOnly](True)>
    <DefaultValue(False)>
    <DisplayName("Outdated")>
    <Description("Defines if this function is outdated/replaced by a newer one. This function is still active and can be used, however not updated any more.")>
    <Category("Global")>
    Public ReadOnly Property UserDef_FunctionOutdated() As Boolean
        Get
            ' Mirrors the overridable isOutdated, so it follows any override.
            Return isOutdated()
        End Get
    End Property

    <Browsable(True)>
    <DefaultValue(False)>
    <DisplayName("Dialog-Show")>
    <Description("Defines if dialogs should be shown as dialogs or additional options are requested from the" & "command line." & vbNewLine &
                 "Limitations: at least this is CAD-Application depending, not all dialogs can be disabled.")>
    <Category("Global")>
    Public Property AcadDialogsEnabled() As Boolean
        Get
            Return pDialogsEnabled
        End Get
        Set(value As Boolean)
            ' Unlike the other editable settings, this setter raises no ValuesChanged.
            pDialogsEnabled = value
        End Set
    End Property

    <Browsable(True), [ReadOnly](False)>
    <XmlIgnore()>
    <Category("Global")>
    Public Overridable ReadOnly Property isFree() As Boolean
        Get
            ' The base default for the ID is "", so a module counts as free unless it overrides
            ' TORTERIORegAppID with a non-empty value.
            Return String.IsNullOrEmpty(TORTERIORegAppID)   'in base version, may be overwritten and modified for full version
        End Get
    End Property

    <Browsable(True), [ReadOnly](False)>
    <XmlIgnore()>
    <Category("Global")>
    Public Overridable ReadOnly Property isCustomerSpecific() As Boolean
        Get
            ' Example: "*" becomes "", so the module is not customer specific, while "ABC*"
            ' becomes "ABC", so it is.
            Return Not (String.IsNullOrEmpty(ModuleLimitedToCompanies.Replace("*", "")))
        End Get
    End Property

    <Browsable(True), [ReadOnly](False)>
    <XmlIgnore()>
    <Category("Global")>
    Public Overridable ReadOnly Property missingBaseSoftwareName() As String
        Get
            Return ""
        End Get
    End Property
    <Browsable(True), [ReadOnly](False)>
    <XmlIgnore()>
    <Category("Global")>
    Public Overridable ReadOnly Property isMissingBaseSoftware() As Boolean
        Get
            ' Derived classes only need to override missingBaseSoftwareName; any non-empty name
            ' makes this true and turns the node OrangeRed.
            Return Not (String.IsNullOrEmpty(missingBaseSoftwareName))
        End Get
    End Property


    <Browsable(False)>
    <XmlIgnore()>
    <Category("Global")>
    Public Shared pIsActivated_CBoxAdvanced As Boolean = False
    <Browsable(False)>
    <XmlIgnore()>
    <Category("Global")>
    Public Overridable ReadOnly Property TORTERIORegAppName() As String = ""

    <Browsable(False)>
    <XmlIgnore()>
    <Category("Global")>
    Public Overridable ReadOnly Property TORTERIORegAppID() As String = ""

    Public Overridable Function IsActivated(ByRef ASM As System.Reflection.Assembly) As Boolean
        ' The result is cached per instance, so later calls return the first answer even if
        ' registration changes during the session.
        If (pActivationTested = False) Then
            If Me.isFree Then
                pIsActivated = True
            Else
                ' Only modules whose ID equals this exact value consult the shared flag.
                If TORTERIORegAppID = "5930" Then
                    If pIsActivated_CBoxAdvanced Then pIsActivated = True : GoTo L0 'this is the special "all-in-one" BOX full-version, if this is registered all other modules are unlocked
                End If
                'This is an extra modules to be registered for use individually
                Dim f As New IO.FileInfo(ASM.Location)
                ' The registration check gets the DLL's last-write date as yyyyMMdd and its major
                ' file version as text, for example "3" for version 3.x.
                Dim dll_filedate As String = f.LastWriteTime.ToString("yyyyMMdd")
                Dim dll_ver As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(f.FullName)
                pIsActivated = TORTERIO.RegUpdate.Registration.Registration.TORTERIO_isregistered(TORTERIORegAppName, TORTERIORegAppID, dll_ver.FileMajorPart.ToString(), dll_filedate, False, True, "", False)
                ' A successful registration under that same ID also unlocks other instances
                ' through the shared flag.
                If pIsActivated AndAlso TORTERIORegAppID = "5930" Then pIsActivated_CBoxAdvanced = True
            End If
L0:         'if main CBoxAdvanced ISHID "5930" is registered, than all other module-ID-registration return true (is activated)
            ' Reached both after a normal check and through the GoTo, so either path marks this
            ' instance as tested.
            pActivationTested = True
        End If
        Return pIsActivated
    End Function

    'some functions are flagged as developer functions.
    'This is used during runtime to filter functions used by TORTERIO-developer from the user containing developer functions not for customer use
    '(maybe e.g. under constructio) from not developer available functions.
    '   NOTE this info will be returned by override function in dev-functions, however in code accesible by interface
    <Browsable(True), [ReadOnly](True)>
    <XmlIgnore()>
    <Category("Global")>
    Public Overridable ReadOnly Property isDevFunction_IF() As Boolean
        Get
            Return False
        End Get
    End Property

    <Browsable(True)>
    <DisplayName("DrawFunc ClassDef")>
    <XmlIgnore()>
    <Category("Global")>
    Public ReadOnly Property DrawFuncClass() As String
        Get
            ' The full type name, namespace included. The ribbon icon lookup strips a fixed prefix
            ' from it to get the icon name.
            Return Me.GetType.FullName
        End Get
    End Property

    ''' <summary>
    ''' Copies by serializing to XML and deserializing, so XmlIgnore members such as the icons and
    ''' activation state are not carried over. Setters run on the new object, including the name
    ''' validation.
    ''' </summary>
    Public Function cloneMe(ByRef installedModules As Collection) As Object
        Dim xmlStr As String
        Dim clonedObj As Object
        xmlStr = getSerialized(Me)
        clonedObj = getDeSerialized(xmlStr, installedModules)
        Return clonedObj
    End Function

    Public Shared Function getSerialized(ByRef Obj As Object) As String
        Dim xmlStr As String = ""
        ' The default namespace must equal the one used in both getDeSerialized overloads, or
        ' deserialization fails and returns Nothing.
        Dim serializer As New XmlSerializer(Obj.GetType(), "TORTERIO.TORTERIOAcScript")
        Dim writer As New IO.StringWriter()
        serializer.Serialize(writer, Obj)
        xmlStr = writer.ToString()
        Return xmlStr
    End Function

    Public Shared Function getDeSerialized(ByVal XmlStr As String, ByRef installedModules As Collection) As CBoxBase
        Dim result As CBoxBase = Nothing
        For Each asm As System.Reflection.Assembly In installedModules
            For Each t As Type In asm.GetExportedTypes()
                If t.IsClass Then
                    Debug.Print(t.Name)
                    ' XmlSerializer starts the root element with the class name followed by its
                    ' xmlns:xsi and xmlns:xsd declarations, so this finds the matching class by
                    ' plain name. Example: "<Line xmlns:xs" matches class Line but not LineX,
                    ' because of the space.
                    If XmlStr.Contains("<" & t.Name & " xmlns:xs") Then
                        Dim reader As New IO.StringReader(XmlStr)
                        Try
                            Try
                                Dim serializer As New XmlSerializer(t, "TORTERIO.TORTERIOAcScript")
                                ' CType throws if the class is not a CBoxBase; the catch below
                                ' turns that into Nothing.
                                result = CType(serializer.Deserialize(reader), CBoxBase)
                                If result IsNot Nothing Then
                                    ' Exit For leaves only the type loop of the current assembly.
                                    ' The assembly loop continues, and a matching type in a later
                                    ' assembly is still tried, with its outcome becoming the
                                    ' result.
                                    Exit For
                                End If
                            Catch ex As Exception
                                ' Every deserialization error is swallowed, so callers only see
                                ' Nothing and have to check for it.
                                result = Nothing
                            End Try
                        Finally
                            If reader IsNot Nothing Then
                                reader.Close()
                                reader = Nothing
                            End If
                        End Try
                    End If
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Same search as the Collection overload, for callers that hold the assemblies in a typed
    ''' list.
    ''' </summary>
    Public Shared Function getDeSerialized(ByVal XmlStr As String, ByRef installedModules As List(Of System.Reflection.Assembly)) As CBoxBase
        Dim result As CBoxBase = Nothing
        For Each asm As System.Reflection.Assembly In installedModules
            For Each t As Type In asm.GetExportedTypes()
                If t.IsClass Then
                    Debug.Print(t.Name)
                    If XmlStr.Contains("<" & t.Name & " xmlns:xs") Then
                        Dim reader As New IO.StringReader(XmlStr)
                        Try
                            Try
                                Dim serializer As New XmlSerializer(t, "TORTERIO.TORTERIOAcScript")
                                result = CType(serializer.Deserialize(reader), CBoxBase)
                                If result IsNot Nothing Then
                                    Exit For
                                End If
                            Catch ex As Exception
                                result = Nothing
                            End Try
                        Finally
                            If reader IsNot Nothing Then
                                reader.Close()
                                reader = Nothing
                            End If
                        End Try
                    End If
                End If
            Next
        Next
        Return result
    End Function

    Public Shared Sub ClearReportElements()
        ' After this, ReportElements is Nothing until InitReportElements runs again.
        ReportElements = Nothing
    End Sub

    Public Shared Sub InitReportElements()
        ' Keeps an existing list and its entries; only a Nothing list is replaced with a new empty
        ' one.
        If ReportElements Is Nothing Then ReportElements = New List(Of CheckResult)
    End Sub

End Class
