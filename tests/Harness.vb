''' <summary>
''' Runs the program's own form against the reader's stand-in: makes a hopper of sheets, clicks a
''' button on the shown form, answers every message box and keeps its text.
''' </summary>
Public Module Harness

    Public Class JobRun
        Public Messages As New List(Of String)
        Public Log As String
        ' The Data_<t>.csv files that the run wrote, joined in time order.
        Public Csv As String
        Public Closed As Boolean
    End Class

    ' The program's folder, where it writes Data_<t>.csv and the images.
    Public ReadOnly ProgramFolder As String = Path.GetDirectoryName(GetType(Sk_Dv_Sample.Sk_Dv_Sample).Assembly.Location)

    ' Each sheet is a list of file names, each followed by its content.
    Public Function MakeHopper(ParamArray sheets As String()()) As String
        Dim hopper = Path.Combine(Path.GetTempPath(), "hopper_" & Guid.NewGuid().ToString("N"))
        For i = 0 To sheets.Length - 1
            Dim folder = Path.Combine(hopper, "s" & (i + 1))
            Directory.CreateDirectory(folder)
            For j = 0 To sheets(i).Length - 1 Step 2
                File.WriteAllText(Path.Combine(folder, sheets(i)(j)), sheets(i)(j + 1))
            Next
        Next
        Return hopper
    End Function

    Public Function Find(form As Form, name As String) As Control
        Return form.Controls.Find(name, True)(0)
    End Function

    ' checks names the check boxes to tick, comma-separated; options sets SKDV_OPTION.
    Public Function Click(button As String, hopper As String, Optional checks As String = "",
                          Optional options As String = Nothing, Optional answer As DialogResult = DialogResult.OK) As JobRun
        For Each old In Directory.GetFiles(ProgramFolder, "Data_*.csv").Concat(Directory.GetFiles(ProgramFolder, "Image*.bmp"))
            File.Delete(old)
        Next
        Environment.SetEnvironmentVariable("SKDV_HOPPER", hopper)
        Environment.SetEnvironmentVariable("SKDV_OPTION", options)
        Dim run As New JobRun
        Dim answered As New List(Of Form)
        Dim form As New Sk_Dv_Sample.Sk_Dv_Sample()
        For Each check In checks.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            CType(Find(form, check), CheckBox).Checked = True
        Next
        Using answerer As New Timer With {.Interval = 20}
            AddHandler answerer.Tick,
                Sub()
                    For Each box In Application.OpenForms.Cast(Of Form)().ToArray()
                        If box.GetType().Name = "MessageBoxForm" AndAlso box.Visible AndAlso Not answered.Contains(box) Then
                            answered.Add(box)
                            run.Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                            box.DialogResult = answer
                        End If
                    Next
                End Sub
            answerer.Start()
            form.Show()
            CType(Find(form, button), Button).PerformClick()
        End Using
        run.Closed = form.IsDisposed
        If Not run.Closed Then
            run.Log = Find(form, "RICH_TEXT_BOX").Text
            form.Dispose()
        End If
        run.Csv = String.Concat(Directory.GetFiles(ProgramFolder, "Data_*.csv").OrderBy(Function(f) f).Select(AddressOf File.ReadAllText))
        Return run
    End Function

    ' Line ends as LF and each [Data_<t>.csv] header as [Data], so texts compare whatever the time.
    Public Function Plain(text As String) As String
        Return Regex.Replace(text.Replace(vbCr, ""), "\[Data_\d{17}\.csv\]", "[Data]")
    End Function

End Module
