Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Works the program's windows as a user would: each window it opens is handed to a handler, and
''' each message box is closed with its text kept in Messages.
''' </summary>
Friend Module Ui

    Public Messages As New List(Of String)

    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    ''' <summary>
    ''' Runs action; while it runs, every new window goes to handler once and every message box is
    ''' closed. Two timers, so boxes are closed while a handler waits on one.
    ''' </summary>
    Public Sub Run(ByVal action As Action, Optional ByVal handler As Action(Of Form) = Nothing)
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim boxes As New Timer With {.Interval = 20}
        Dim windows As New Timer With {.Interval = 20}
        AddHandler boxes.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If f.Visible AndAlso f.GetType().Name = "MessageBoxForm" AndAlso seen.Add(f) Then
                                           Messages.Add(CStr(f.GetType().GetField("msgbox_text", Hidden).GetValue(f)).Trim())
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        AddHandler windows.Tick, Sub()
                                     For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                         If f.Visible AndAlso f.GetType().Name <> "MessageBoxForm" AndAlso seen.Add(f) AndAlso handler IsNot Nothing Then handler(f)
                                     Next
                                 End Sub
        boxes.Start()
        windows.Start()
        Try
            action()
        Finally
            boxes.Stop()
            windows.Stop()
        End Try
    End Sub

    ''' <summary>A control of a form by its field name.</summary>
    Public Function Ctl(Of T)(ByVal form As Form, ByVal name As String) As T
        Return CType(form.GetType().GetProperty(name, Hidden).GetValue(form), T)
    End Function

    ''' <summary>Clicks a control as the user does, so its Click handlers run.</summary>
    Public Sub Click(ByVal control As Control)
        GetType(Control).GetMethod("OnClick", Hidden).Invoke(control, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Runs action and returns the items the device saved meanwhile, each as its kind and Oid
    ''' ("Kind") and its properties.
    ''' </summary>
    Public Function Saved(ByVal action As Action) As List(Of Dictionary(Of String, String))
        Dim log = IO.Path.GetTempFileName()
        Environment.SetEnvironmentVariable("DEVICE_STORE_LOG", log)
        Try
            action()
            Return IO.File.ReadAllLines(log).Select(Function(line) ("Kind=" & line).Split(ControlChars.Tab).ToDictionary(Function(p) p.Split("="c)(0), Function(p) p.Substring(p.IndexOf("="c) + 1))).ToList()
        Finally
            Environment.SetEnvironmentVariable("DEVICE_STORE_LOG", Nothing)
            IO.File.Delete(log)
        End Try
    End Function

    Public Sub Menu(ByVal form As Form, ByVal text As String)
        form.Menu.MenuItems.Cast(Of MenuItem).First(Function(m) m.Text = text).PerformClick()
    End Sub

    ''' <summary>Starts the program's main window as its start does.</summary>
    Public Function Start() As Form1
        Messages.Clear()
        Dim main As New Form1
        main.Show()
        Return main
    End Function

End Module

''' <summary>
''' Tests that start the program: each begins and ends without the settings key.
''' </summary>
Public MustInherit Class CleanSettings
    Implements IDisposable

    Protected Sub New()
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(keyName, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(keyName, False)
    End Sub

    ''' <summary>Stores settings as a run on the given day would have.</summary>
    Protected Shared Sub Store(ByVal firstRun As Date, ByVal sat As String, ByVal code As String)
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(keyName)
            key.SetValue("Timestamp", firstRun.ToShortDateString())
            For Each value In New Dictionary(Of String, String) From {{"Obs", "ZL3TST"}, {"Lat", "-43.5"}, {"Lon", "172.25"}, {"Hgt", "90"}, {"Reg", code}, {"Sat", sat}, {"MinEl", "1"}, {"LclTime", "False"}}
                key.SetValue(value.Key, value.Value)
            Next
        End Using
    End Sub

    Protected Shared Function Stored(ByVal name As String) As Object
        Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyName)
            Return key.GetValue(name)
        End Using
    End Function
End Class
