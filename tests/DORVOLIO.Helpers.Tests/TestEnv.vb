Imports System.Data.SqlClient
Imports System.Reflection

' Message boxes are answered through Application.OpenForms, which all tests share: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests share: a desktop of their own, dialogs answered, the stand-ins' addresses.</summary>
Friend Module TestEnv
    ''' <summary>A fresh desktop folder (Mono reads XDG_DESKTOP_DIR), removed when the run ends.</summary>
    Public ReadOnly Desktop As String = MakeDesktop()

    Private Function MakeDesktop() As String
        Dim desk = Path.Combine(Path.GetTempPath(), "helpers-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(desk)
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", desk)
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Directory.Delete(desk, True)
        Return desk
    End Function

    ''' <summary>
    ''' Runs act while a timer answers what it shows, as a user would: a save dialog gets saveAs and
    ''' Save, a message box OK. Returns each message box as "title|text".
    ''' </summary>
    Public Function Answering(act As Action, Optional saveAs As String = Nothing) As List(Of String)
        Dim boxes As New List(Of String)
        Using t As New Timer() With {.Interval = 100}
            AddHandler t.Tick,
                Sub()
                    For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                        If f.GetType().Name = "MessageBoxForm" Then
                            boxes.Add(f.Text & "|" & CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                            f.Close()
                        ElseIf f.GetType().Name = "DialogForm" Then
                            Dim all = f.Controls.Cast(Of Control)()
                            all.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = saveAs
                            all.OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick()
                        End If
                    Next
                End Sub
            t.Start()
            act()
        End Using
        Return boxes
    End Function

    ''' <summary>A grid bound to table, on a form as in the callers, without the new-row line.</summary>
    Public Function Grid(table As DataTable) As DataGridView
        Dim g As New DataGridView() With {.AllowUserToAddRows = False}
        Dim f As New Form()
        f.Controls.Add(g)
        g.DataSource = table
        Return g
    End Function

    ''' <summary>A connection string to a fresh database of the SQL Server stand-in (env SQLSERVER_PORT).</summary>
    Public Function NewDatabase() As String
        Return "Server=127.0.0.1\SQLEXPRESS," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330") &
               ";Database=helpers_" & Guid.NewGuid().ToString("N") & ";user id=sa;pwd=x"
    End Function

    Public Sub Exec(cs As String, sql As String)
        Using cn As New SqlConnection(cs), cmd As New SqlCommand(sql, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
