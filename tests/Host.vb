Imports System.Reflection
Imports System.Drawing.Imaging

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Loads a widget the way the host does, from its own folder under widgets/, and works it: draws,
''' taps, reads its fields, and reads and closes the message boxes it shows.
''' </summary>
Public Module Host
    Public ReadOnly Widgets As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(Host).Assembly.Location), "../../widgets"))

    ''' <summary>Writes the device state file (Name=value lines) and points DEVICE_STATE at it.</summary>
    Public Function DeviceState(ParamArray lines() As String) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), "device-state-test.txt")
        IO.File.WriteAllLines(file, lines)
        Environment.SetEnvironmentVariable("DEVICE_STATE", file)
        Return file
    End Function

    Public Function Load(ByVal name As String, Optional ByVal unlocked As Boolean = False, Optional ByVal settings As String = Nothing) As Object
        Dim dll As String = Path.Combine(Widgets, name, name & ".dll")
        Dim widget As Object = Activator.CreateInstance(Assembly.LoadFrom(dll).GetTypes().First(Function(t) t.Name = "Widget"))
        If unlocked Then SetField(widget, "isUnlocked", True)
        widget.LoadWidget(If(settings, Path.Combine(Widgets, name, "settings.txt")))
        Return widget
    End Function

    ''' <summary>Loads a widget whose first draw starts loading its data on a thread, and draws until the data is in.</summary>
    Public Function LoadAndWait(ByVal name As String, ByVal unlocked As Boolean, ByVal field As String) As Object
        DeviceState()
        Dim widget As Object = Load(name, unlocked)
        DrawUntil(widget, Function() GetField(widget, field) IsNot Nothing)
        Return widget
    End Function

    ''' <summary>Draws the widget until done holds or ten seconds have passed, then once more.</summary>
    Public Sub DrawUntil(ByVal widget As Object, ByVal done As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(10)
        Do
            Draw(widget)
            Threading.Thread.Sleep(50)
        Loop Until done() Or Now > until
        Draw(widget)
    End Sub

    Public Function Position(ByVal widget As Object) As Rectangle
        Return New Rectangle(0, 0, widget.GetDimension("width"), widget.GetDimension("height"))
    End Function

    Public Function Draw(ByVal widget As Object) As Bitmap
        Dim bmp As New Bitmap(CInt(widget.GetDimension("width")), CInt(widget.GetDimension("height")))
        Using g As Graphics = Graphics.FromImage(bmp)
            widget.DrawWidget(g, "", Position(widget), New ImageAttributes(), 0)
        End Using
        Return bmp
    End Function

    Public Sub Tap(ByVal widget As Object, ByVal x As Integer, ByVal y As Integer)
        widget.ClickOnWidget(Position(widget), New Point(x, y))
    End Sub

    ''' <summary>The click areas the widget's manager holds now, as (id, rectangle, info).</summary>
    Public Function Areas(ByVal widget As Object) As List(Of Tuple(Of String, Rectangle, Object))
        Dim list As IEnumerable = GetField(GetField(widget, "widgetMgr"), "areas")
        Return list.Cast(Of Object).Select(Function(a) Tuple.Create(CStr(a.Item1), CType(a.Item2, Rectangle), a.Item3.getInfo())).ToList()
    End Function

    ''' <summary>Taps the middle of the last drawn area with this id, or whose id and info pass the test.</summary>
    Public Sub TapId(ByVal widget As Object, ByVal id As String, Optional ByVal test As Func(Of String, Object, Boolean) = Nothing)
        Dim area As Rectangle = Areas(widget).Last(Function(a) If(test Is Nothing, a.Item1 = id, a.Item1.StartsWith(id) AndAlso test(a.Item1, a.Item3))).Item2
        Tap(widget, area.X + area.Width \ 2, area.Y + area.Height \ 2)
    End Sub

    Public Function GetField(ByVal obj As Object, ByVal name As String) As Object
        Return obj.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(obj)
    End Function

    Public Sub SetField(ByVal obj As Object, ByVal name As String, ByVal value As Object)
        obj.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(obj, value)
    End Sub

    ''' <summary>Runs action and returns the texts of the message boxes it showed, closing each.</summary>
    Public Function MessageBoxes(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                                       If text IsNot Nothing Then
                                           texts.Add(text.GetValue(f))
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        action()
        timer.Dispose()
        Return texts
    End Function

    ''' <summary>Whether the pixel is nearest in colour to expected of the given choices.</summary>
    Public Function Near(ByVal actual As Color, ByVal expected As Color) As Boolean
        Return Math.Abs(CInt(actual.R) - expected.R) + Math.Abs(CInt(actual.G) - expected.G) + Math.Abs(CInt(actual.B) - expected.B) < 40
    End Function
End Module

Public Module Stores
    ''' <summary>Writes the PIM store (one item a line) and points PIM_STORE at it; each call a new file.</summary>
    Public Function PimStore(ParamArray lines() As String) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), "pim-store-" & Guid.NewGuid().ToString("N") & ".txt")
        IO.File.WriteAllLines(file, lines)
        Environment.SetEnvironmentVariable("PIM_STORE", file)
        Return file
    End Function

    Public Function At(ByVal time As Date) As String
        Return time.ToString("yyyy-MM-dd HH:mm")
    End Function

    ''' <summary>Runs action with the widget folder's settings.txt replaced by lines, then puts it back.</summary>
    Public Sub WithSettings(ByVal name As String, ByVal lines() As String, ByVal action As Action)
        Dim file As String = Path.Combine(Host.Widgets, name, "settings.txt")
        Dim original As String = IO.File.ReadAllText(file)
        Try
            IO.File.WriteAllLines(file, lines)
            action()
        Finally
            IO.File.WriteAllText(file, original)
        End Try
    End Sub
End Module

''' <summary>
''' GorapsWeather's data as its update script leaves it: registry values under
''' HKLM\Software\Goraps\GorapsWeather and a GORAPSWeather folder of icons beside the widget folders.
''' The update time is 12:10 pm, and the description has no "feels".
''' </summary>
Public Class GorapsData
    Implements IDisposable
    Private Const Key As String = "Software\Goraps\GorapsWeather"
    Private ReadOnly folder As String = Path.Combine(Host.Widgets, "GORAPSWeather")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(folder, "gfx"))
        Using icon As New Bitmap(40, 40)
            icon.Save(Path.Combine(folder, "gfx", "cloudy.png"), Imaging.ImageFormat.Png)
        End Using
        Using weather As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Key)
            SetValues(weather.CreateSubKey("Page1"), "Time", "London, UK 12:10 pm")
            SetValues(weather.CreateSubKey("Page2"), "Desc", "Cloudy", "CurrentTemp2", "7", "TodayTemps", "9/3", "CurrentIcon", "cloudy", "Winds", "W 10", "Other", "Humidity 80%, UV 1")
            For i As Integer = 3 To 7
                SetValues(weather.CreateSubKey("Page" & i), "Temps", "9/3", "ForecastIcon", "cloudy", "Winds", "W 10", "Desc", "Cloudy", "Other", "Humidity 80%, UV 1",
                          "Day", Today.AddDays(i - 3).ToString("dddd, M/d/yyyy", Globalization.CultureInfo.InvariantCulture))
            Next
        End Using
    End Sub

    Private Shared Sub SetValues(ByVal key As Microsoft.Win32.RegistryKey, ParamArray namesAndValues() As String)
        For i As Integer = 0 To namesAndValues.Length - 1 Step 2
            key.SetValue(namesAndValues(i), namesAndValues(i + 1))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("Software\Goraps", False)
        Directory.Delete(folder, True)
    End Sub
End Class
