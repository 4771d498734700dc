' The example host: WidgetHost <widget dll> [<settings file>]. It loads the widget's assembly, creates its
' Widget, calls LoadWidget (with the settings file, by default settings.txt beside the DLL), sizes the
' window from GetDimension, repaints through DrawWidget every second, hands taps to ClickOnWidget and the
' mouse wheel to ScrollWidget where the widget has one, and calls DisposeWidget on close.
Imports System.IO
Imports System.Reflection

Module WidgetHost
    Private widget As Object
    Private position As Rectangle

    Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: WidgetHost <widget dll> [<settings file>]")
            Environment.Exit(2)
        End If
        Dim dll As String = Path.GetFullPath(args(0))
        Dim type As Type = Assembly.LoadFrom(dll).GetTypes().First(Function(t) t.Name = "Widget")
        widget = Activator.CreateInstance(type)
        widget.LoadWidget(If(args.Length > 1, Path.GetFullPath(args(1)), Path.Combine(Path.GetDirectoryName(dll), "settings.txt")))
        position = New Rectangle(0, 0, Math.Max(1, widget.GetDimension("width")), Math.Max(1, widget.GetDimension("height")))

        Dim form As New Form With {.Text = Path.GetFileNameWithoutExtension(dll), .ClientSize = position.Size, .BackColor = Color.DimGray}
        form.GetType().GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(form, True, Nothing)
        AddHandler form.Paint, Sub(sender, e) widget.DrawWidget(e.Graphics, type.Namespace, position, New Imaging.ImageAttributes(), 0)
        AddHandler form.MouseClick, Sub(sender, e)
                                        widget.ClickOnWidget(position, e.Location)
                                        form.Invalidate()
                                    End Sub
        If type.GetMethod("ScrollWidget") IsNot Nothing Then
            AddHandler form.MouseWheel, Sub(sender, e)
                                            widget.ScrollWidget(-e.Delta \ 120)
                                            form.Invalidate()
                                        End Sub
        End If
        AddHandler form.FormClosed, Sub() widget.DisposeWidget()
        Dim timer As New Timer With {.Interval = 1000, .Enabled = True}
        AddHandler timer.Tick, Sub() form.Invalidate()
        Application.Run(form)
    End Sub
End Module
