Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

''' <summary>
''' Sharing the "CBox" collection with CadTests makes xUnit run these classes one after the other.
''' This matters because they touch static state such as the LOCALE variable and the CBoxToolsCAD
''' settings.
''' </summary>
<Collection("CBox")>
Public Class BaseTests

    ''' <summary>
    ''' Overriding ModuleLimitedToCompanies is what the tree test treats as a customer-specific
    ''' module, which gets blue text and the "Individual-Entwicklung" tooltip.
    ''' </summary>
    Public Class CustomerModule
        Inherits FeeModule
        Public Overrides ReadOnly Property ModuleLimitedToCompanies As String = "ACME"
    End Class

    ''' <summary>
    ''' Outdated, yet also customer-specific and missing its base, so TreePresentation shows which
    ''' state wins: it comes out gray, not blue or orange-red.
    ''' </summary>
    Public Class OutdatedModule
        Inherits CustomerModule
        Public Overrides ReadOnly Property isOutdated As Boolean = True
        Public Overrides ReadOnly Property missingBaseSoftwareName As String = "Base"
    End Class

    ''' <summary>
    ''' Differs from CustomerModule only by naming a missing base product, which turns the node
    ''' orange-red instead of the customer blue.
    ''' </summary>
    Public Class NeedsBaseModule
        Inherits CustomerModule
        Public Overrides ReadOnly Property missingBaseSoftwareName As String = "Base"
    End Class

    ''' <summary>
    ''' Holds one entry per ValuesChanged event, as (name, old value, new value). xUnit builds a new
    ''' BaseTests for each test, so every test starts with an empty list.
    ''' </summary>
    Private ReadOnly changes As New List(Of Tuple(Of String, Object, Object))

    ''' <summary>
    ''' The handler is attached only after the module has been constructed, so events raised by its
    ''' constructor are never recorded.
    ''' </summary>
    Private Function Listened(Of T As CBoxBase)(m As T) As T
        AddHandler m.ValuesChanged, Sub(name, oldValue, newValue) changes.Add(Tuple.Create(name, oldValue, newValue))
        Return m
    End Function

    ''' <summary>
    ''' NoInlining on this method and on AssignName keeps each as its own frame on the call stack.
    ''' The name test expects the setter to take the import path only when it is reached through
    ''' ImportTestConfig.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub ImportTestConfig(m As CBoxBase, name As String)
        AssignName(m, name)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub AssignName(m As CBoxBase, name As String)
        m.UserDef_FunctionName = name
    End Sub

    ''' <summary>Sets the name and answers the message box that refuses it.</summary>
    Private Shared Sub RefuseName(m As CBoxBase, name As String)
        WithForm(Sub(f) f.Close(), Function()
                                       AssignName(m, name)
                                       Return 0
                                   End Function)
    End Sub

    <Fact>
    Public Sub UserDefSettings_AreStoredAndReportedThroughValuesChanged()
        ' Expected trace: the padded and the bare "Kurz" give one event, since the stored name is
        ' trimmed and a repeat is no change. The second False and AcadDialogsEnabled give none,
        ' and the enable flag reports under the name UserDef_FunctionEnableDisable.
        Dim m As AcScriptObjects_Line = Listened(New AcScriptObjects_Line)
        Assert.Equal("Line", m.UserDef_FunctionName)
        m.UserDef_FunctionName = "  Kurz  "
        m.UserDef_FunctionName = "Kurz"
        m.UserDef_FunctionDescription = "Neu"
        m.UserDef_FunctionEnabled = False
        m.UserDef_FunctionEnabled = False
        m.AcadDialogsEnabled = True
        Assert.Equal("Kurz", m.UserDef_FunctionName)
        Assert.True(m.AcadDialogsEnabled)
        Assert.Equal({Tuple.Create(Of String, Object, Object)("UserDef_FunctionName", "Line", "Kurz"),
                      Tuple.Create(Of String, Object, Object)("UserDef_FunctionDescription", "Draws a line", "Neu"),
                      Tuple.Create(Of String, Object, Object)("UserDef_FunctionEnableDisable", True, False)}, changes)
    End Sub

    <Fact>
    Public Sub ValuesChanged_PassesTheNewIconAndRibbonSize()
        ' Both icon setters report under one name with Nothing as the old value. The ribbon size
        ' reports even an unchanged set, giving (False, False) as the fourth entry, unlike the
        ' repeated enable flag in the previous test.
        Dim m As AcScriptObjects_Line = Listened(New AcScriptObjects_Line)
        Dim small As New Bitmap(16, 16), large As New Bitmap(32, 32)
        m.UserDef_FunctionTreeIconImageSmall = small
        m.UserDef_FunctionTreeIconImageLarge = large
        m.UserDef_RibbonIconSizeLarge = False
        m.UserDef_RibbonIconSizeLarge = False
        Assert.Equal({Tuple.Create(Of String, Object, Object)("UserDef_FunctionTreeIconImage", Nothing, small),
                      Tuple.Create(Of String, Object, Object)("UserDef_FunctionTreeIconImage", Nothing, large),
                      Tuple.Create(Of String, Object, Object)("UserDef_RibbonIconSizeLarge", True, False),
                      Tuple.Create(Of String, Object, Object)("UserDef_RibbonIconSizeLarge", False, False)}, changes)
    End Sub

    <Fact>
    Public Sub UserDefFunctionName_RefusesEmptyAndInvalidNamesButAnImportStoresThemWithoutApostrophes()
        Dim m As AcScriptObjects_Line = Listened(New AcScriptObjects_Line)
        ' Both the blank name and "A*B" are refused on this path, leaving the default "Line" and
        ' raising no event.
        RefuseName(m, "   ")
        RefuseName(m, "A*B")
        Assert.Equal("Line", m.UserDef_FunctionName)
        Assert.Empty(changes)
        ' Through the import path a name with an invalid character is kept: "A'B*" loses only its
        ' apostrophe and becomes "AB*", with a single event from "Line".
        ImportTestConfig(m, "A'B*")
        Assert.Equal("AB*", m.UserDef_FunctionName)
        Assert.Equal(Tuple.Create(Of String, Object, Object)("UserDef_FunctionName", "Line", "AB*"), changes.Single())
    End Sub

    <Fact>
    Public Sub TreePresentation_FollowsTheModuleKind()
        Dim asm As Reflection.Assembly = GetType(BaseTests).Assembly
        Dim free As New AcScriptObjects_Line
        ' An enabled free module draws in WindowText on white; disabling it changes only the
        ' background, to RGB 255,220,205.
        Assert.Equal(Color.FromKnownColor(KnownColor.WindowText), free.TreeNodeColor)
        Assert.Equal(Color.White, free.TreeNodeBackgroundColor)
        free.UserDef_FunctionEnabled = False
        Assert.Equal(Color.FromArgb(255, 220, 205), free.TreeNodeBackgroundColor)
        Assert.Contains("Kostenfreies Modul", free.TreeNodeTooltip(asm))
        ' The tooltip opens with the description, a blank line and the assembly's full name; the
        ' kind text such as "Kostenfreies Modul" follows somewhere after.
        Assert.StartsWith("Draws a line" & vbNewLine & vbNewLine & asm.GetName.ToString, free.TreeNodeTooltip(asm))
        ' Kind colors checked here: fee module light sea green, customer module blue, missing base
        ' orange-red, outdated gray.
        Assert.Equal(Color.LightSeaGreen, New FeeModule().TreeNodeColor)
        Assert.Contains("Kostenpflichtige Funktion", New FeeModule().TreeNodeTooltip(asm))
        Assert.Equal(Color.Blue, New CustomerModule().TreeNodeColor)
        Assert.Contains("Individual-Entwicklung", New CustomerModule().TreeNodeTooltip(asm))
        Assert.Equal(Color.OrangeRed, New NeedsBaseModule().TreeNodeColor)
        Assert.Equal(Color.Gray, New OutdatedModule().TreeNodeColor)
        Assert.Contains("Funktion veraltet", New OutdatedModule().TreeNodeTooltip(asm))
    End Sub

    <Fact>
    Public Sub IsActivated_FreeModulesAreActiveAndFeeBasedOnesAreRefusedOnce()
        ' A free module counts as active even with no assembly to check.
        Assert.True(New AcScriptObjects_Line().IsActivated(Nothing))
        Dim fee As New FeeModule
        ' The first check of a fee module is refused. The second call with Nothing returns False
        ' without failing, so the first outcome is kept. A fresh module given Nothing instead
        ' throws NullReferenceException.
        Assert.False(fee.IsActivated(GetType(FeeModule).Assembly))
        Assert.False(fee.IsActivated(Nothing))
        Assert.Throws(Of NullReferenceException)(Function() New FeeModule().IsActivated(Nothing))
    End Sub

    <Fact>
    Public Sub RibbonIconFilename_NeedsBothSizesInTheIconsFolder()
        ' ICONS sits one level above the application folder. The Finally block deletes it with its
        ' files, so no other test finds these icons.
        Dim icons As String = IO.Path.GetFullPath(IO.Path.Combine(My.Application.Info.DirectoryPath, "..", "ICONS"))
        IO.Directory.CreateDirectory(icons)
        Try
            IO.File.WriteAllText(IO.Path.Combine(icons, "CBOX_LINE_16x16.png"), "")
            IO.File.WriteAllText(IO.Path.Combine(icons, "CBOX_LINE_32x32.png"), "")
            IO.File.WriteAllText(IO.Path.Combine(icons, "CBOX_TORTERIO.CBOX.FEEMODULE_16x16.png"), "")
            ' Line has both CBOX_LINE_16x16 and CBOX_LINE_32x32, so it gets the size-free name
            ' CBOX_LINE.png. The fee module has only its 16x16 file and gets an empty string.
            Assert.Equal(IO.Path.Combine(icons, "CBOX_LINE.png"), IO.Path.GetFullPath(New AcScriptObjects_Line().UserDef_RibbonIconFilename))
            Assert.Equal("", New FeeModule().UserDef_RibbonIconFilename)
        Finally
            IO.Directory.Delete(icons, True)
        End Try
    End Sub

    <Fact>
    Public Sub SerializedModules_ComeBackAsTheirTypeAndClone()
        Dim m As New AcScriptObjects_Line
        m.UserDef_FunctionName = "Kopie"
        ' Activation is tested before serializing, so the clone below can show that
        ' pActivationTested is not carried over.
        m.IsActivated(Nothing)
        Dim xml As String = CBoxBase.getSerialized(m)
        ' getDeSerialized accepts both a VB Collection and a List of assemblies to find the type
        ' in. An empty Collection or an unknown type name yields Nothing.
        Dim modules As New Collection
        modules.Add(GetType(BaseTests).Assembly)
        Dim back As CBoxBase = CBoxBase.getDeSerialized(xml, modules)
        Assert.IsType(Of AcScriptObjects_Line)(back)
        Assert.Equal("Kopie", back.UserDef_FunctionName)
        Assert.Equal("Kopie", CBoxBase.getDeSerialized(xml, New List(Of Reflection.Assembly) From {GetType(BaseTests).Assembly}).UserDef_FunctionName)
        Dim clone As CBoxBase = CType(m.cloneMe(modules), CBoxBase)
        Assert.NotSame(m, clone)
        Assert.Equal("Kopie", clone.UserDef_FunctionName)
        Assert.False(clone.pActivationTested)
        Assert.Null(CBoxBase.getDeSerialized(xml, New Collection))
        Assert.Null(CBoxBase.getDeSerialized(xml.Replace("AcScriptObjects_Line", "Unknown"), modules))
    End Sub

    <Fact>
    Public Sub LanguageCode_IsReadOnceFromLocale()
        ' The code is read only once: switching LOCALE to ENU leaves DEU and 1 in place. The
        ' Finally block sets DEU back for later tests in the collection.
        Assert.Equal("DEU", CBoxBase.LanguageCodeShort)
        Assert.Equal(1, CBoxBase.LanguageCodeAsInt)
        Bricscad.ApplicationServices.Application.SetSystemVariable("LOCALE", "ENU")
        Try
            Assert.Equal("DEU", CBoxBase.LanguageCodeShort)
            Assert.Equal(1, CBoxBase.LanguageCodeAsInt)
        Finally
            Bricscad.ApplicationServices.Application.SetSystemVariable("LOCALE", "DEU")
        End Try
    End Sub

End Class
