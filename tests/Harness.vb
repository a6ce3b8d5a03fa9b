Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Sets CONFIG as GetConfiguracionGeneral would, on the SQL Server stand-in that tests/run starts
''' (port in DORVOVIK_TEST_PORT), and runs screens on a UI thread where message boxes are recorded
''' and closed, and other modal windows are handed to the test.
''' </summary>
Public Class Harness
    Public Shared ReadOnly Messages As New List(Of String)

    Public Shared Sub Configure(Optional port As String = Nothing)
        Dim connection As String = "Data Source=127.0.0.1," & If(port, Environment.GetEnvironmentVariable("DORVOVIK_TEST_PORT")) & ";Initial Catalog=DORVOVIK;User ID=test;Password=test;Connect Timeout=3"
        CONFIG.EstuderConnectionString = connection
        CONFIG.PassConnectionString = connection
        CONFIG.SystemConnectionString = connection
        CONFIG.CONN_STRING_SIST = connection
        CONFIG.CONN_STRING_PASS = connection
        CONFIG.CONN_STRING_BOOK = connection
        CONFIG.CLAVE_SISTEMA = DORVOVIK_NET.MOD_GLOBAL.gSISTEMA
        CONFIG.LicenseObjectId = "DORVOVIK"
    End Sub

    Public Shared Function Query(sql As String, ParamArray parameters() As Object) As DataTable
        Return SqlHelper.ExecuteDatatable(sql, CONFIG.CONN_STRING_PASS, parameters)
    End Function

    Public Shared Function Rows(sql As String, ParamArray parameters() As Object) As String
        Return String.Join(";", Query(sql, parameters).Rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray)))
    End Function

    ''' <summary>Runs body on a new UI thread; onWindow gets each modal window that opens, which is then closed.</summary>
    Public Shared Sub Run(body As Action, Optional onWindow As Action(Of Form) = Nothing)
        Messages.Clear()
        Dim failure As Exception = Nothing
        Dim ui As New Thread(
            Sub()
                ' Two timers: one runs the test inside a modal window while the other can still
                ' close the message boxes that it opens.
                Dim seen As New HashSet(Of Form)
                Dim boxes As New System.Windows.Forms.Timer With {.Interval = 50}
                Dim windows As New System.Windows.Forms.Timer With {.Interval = 50}
                AddHandler boxes.Tick,
                    Sub()
                        For Each window As Form In Application.OpenForms.Cast(Of Form).ToList()
                            Dim text As FieldInfo = window.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                            If text IsNot Nothing AndAlso window.Visible AndAlso seen.Add(window) Then
                                Messages.Add(CStr(text.GetValue(window)))
                                window.Close()
                            End If
                        Next
                    End Sub
                AddHandler windows.Tick,
                    Sub()
                        For Each window As Form In Application.OpenForms.Cast(Of Form).ToList()
                            If onWindow Is Nothing OrElse Not window.Modal OrElse Not window.Visible OrElse window.GetType().Name = "MessageBoxForm" OrElse Not seen.Add(window) Then Continue For
                            Try
                                onWindow(window)
                            Catch ex As Exception
                                failure = ex
                            End Try
                            window.Close()
                        Next
                    End Sub
                boxes.Start()
                windows.Start()
                Try
                    body()
                Catch ex As Exception
                    failure = If(failure, ex)
                End Try
                boxes.Stop()
                windows.Stop()
            End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.ToString())
    End Sub

    ''' <summary>Shows a window and gives it a moment to load.</summary>
    Public Shared Sub Open(window As Form)
        window.Show()
        Application.DoEvents()
    End Sub

    Public Shared Function Find(Of T As Control)(root As Control, text As String) As T
        For Each child As Control In root.Controls
            If TypeOf child Is T AndAlso child.Text = text Then Return CType(child, T)
            Dim found As T = Find(Of T)(child, text)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>Clicks a button as a person would, on whatever tab holds it.</summary>
    Public Shared Sub Click(root As Control, caption As String)
        Dim button As Button = Find(Of Button)(root, caption)
        Dim parent As Control = button.Parent
        While parent IsNot Nothing
            If TypeOf parent Is TabPage Then CType(parent.Parent, TabControl).SelectedTab = CType(parent, TabPage)
            parent = parent.Parent
        End While
        button.PerformClick()
        Application.DoEvents()
    End Sub
End Class
