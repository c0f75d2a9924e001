Imports System.Windows.Forms
Imports Bricscad.ApplicationServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Settings, caches, the report list, LOCALE and the active document are shared, so every test
''' class is in this one collection. LOCALE is set to German before anything reads it.
''' </summary>
<CollectionDefinition("CBox")>
Public Class CBoxCollection
    Implements ICollectionFixture(Of LocaleFixture)
End Class

Public Class LocaleFixture
    Public Sub New()
        Bricscad.ApplicationServices.Application.SetSystemVariable("LOCALE", "DEU")
    End Sub
End Class

Public Module TestFiles
    ''' <summary>A new empty folder for one test.</summary>
    Public Function NewFolder() As String
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), "cboxtests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Writes a drawing in the stand-in's text format and returns its path.</summary>
    Public Function WriteDrawing(folder As String, name As String, ParamArray lines() As String) As String
        Dim p As String = IO.Path.Combine(folder, name)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(p))
        IO.File.WriteAllLines(p, lines)
        Return p
    End Function

    ''' <summary>Runs act while a timer hands the first form that shows to onShown, as a user would answer it.</summary>
    Public Function WithForm(Of T)(onShown As Action(Of Form), act As Func(Of T)) As T
        Dim done As Boolean = False
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       Dim f As Form = System.Windows.Forms.Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible)
                                       If f IsNot Nothing AndAlso Not done Then
                                           done = True
                                           timer.Stop()
                                           onShown(f)
                                       End If
                                   End Sub
            timer.Start()
            Dim result As T = act()
            Assert.True(done, "no form was shown")
            Return result
        End Using
    End Function

    ''' <summary>Clicks the form's button that gives result.</summary>
    Public Sub Press(f As Form, result As DialogResult)
        Controls(Of Button)(f).First(Function(b) b.DialogResult = result).PerformClick()
    End Sub

    Public Function Controls(Of T As Control)(f As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In f.Controls
            If TypeOf c Is T Then found.Add(CType(c, T))
            found.AddRange(Controls(Of T)(c))
        Next
        Return found
    End Function
End Module

''' <summary>A free module, as a CBox module defines one.</summary>
Public Class AcScriptObjects_Line
    Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Line"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Draws a line"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return "CAD-General"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Return True
    End Function
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Return True
    End Function
End Class

''' <summary>A fee-based module: it has a registration id.</summary>
Public Class FeeModule
    Inherits AcScriptObjects_Line
    Public Overrides ReadOnly Property TORTERIORegAppID As String
        Get
            Return "1234"
        End Get
    End Property
End Class
