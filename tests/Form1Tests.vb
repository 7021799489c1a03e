Imports System.IO
Imports System.Windows.Forms
Imports TwainConfigApp_PassPA
Imports Xunit

''' <summary>
''' Drives Form1 as a user would: shown (so its Load runs), changed through its lists, spinners and
''' buttons, with every message box answered from a timer. APPDATA, PROGRAMDATA and WINDIR point at
''' a new temporary folder for each test.
''' </summary>
Public Class Form1Tests
  Implements IDisposable

  ''' <summary>
  ''' Each test gets its own random root folder below the temp path, and Dispose deletes it with
  ''' everything inside it. Because xUnit makes a new instance of the class for every test, files
  ''' from one test never reach another.
  ''' </summary>
  Private ReadOnly m_Root As String = Path.Combine(Path.GetTempPath(), "TwainConfigTests_" & Path.GetRandomFileName())
  ''' <summary>
  ''' A Windows Forms timer ticks on the UI thread through the message loop. So it keeps firing
  ''' while a modal dialog runs its own loop, and it can answer dialogs that Load or Close open.
  ''' </summary>
  Private ReadOnly m_Timer As New Timer With {.Interval = 20}
  Private ReadOnly m_Forms As New List(Of Form1)
  ' Title of every message box, in the order they came.
  Private ReadOnly m_Titles As New List(Of String)
  ''' <summary>
  ''' This is the button the timer clicks on the next dialog it sees. Tests set it before the action
  ''' that opens the dialog, because the answer is read at the moment of the tick.
  ''' </summary>
  Private m_Answer As DialogResult = DialogResult.Yes

  ''' <summary>
  ''' The three environment variables are process-wide, so Form1 reads these folders instead of the
  ''' real ones. The timer starts before any form is shown, so a question asked during Load already
  ''' gets an answer.
  ''' </summary>
  Public Sub New()
    For Each name As String In {"APPDATA", "PROGRAMDATA", "WINDIR"}
      Directory.CreateDirectory(Path.Combine(m_Root, name))
      Environment.SetEnvironmentVariable(name, Path.Combine(m_Root, name))
    Next
    AddHandler m_Timer.Tick, AddressOf AnswerMessageBox
    m_Timer.Start()
  End Sub

  ''' <summary>
  ''' The answer goes back to Yes first, so a form that still has unsaved changes accepts its close
  ''' question and really closes. With No, Close would be refused and the window would stay open.
  ''' Forms are closed before the root is deleted.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    m_Answer = DialogResult.Yes
    For Each f As Form1 In m_Forms
      If Not f.IsDisposed Then f.Close()
    Next
    m_Timer.Dispose()
    Directory.Delete(m_Root, True)
  End Sub

  ''' <summary>
  ''' Any visible form other than Form1 whose DialogResult is still None counts as a dialog. Setting
  ''' its DialogResult closes it, and the None check keeps a dialog from being logged twice if the
  ''' timer ticks again before it has gone. It loops over a copy, because OpenForms changes as forms
  ''' close.
  ''' </summary>
  Private Sub AnswerMessageBox(sender As Object, e As EventArgs)
    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
      If Not TypeOf f Is Form1 AndAlso f.Visible AndAlso f.DialogResult = DialogResult.None Then
        m_Titles.Add(f.Text)
        f.DialogResult = m_Answer
      End If
    Next
  End Sub

  ''' <summary>
  ''' The answer is stored before Show, because Show runs Load, and Load may ask about a saved
  ''' configuration at once.
  ''' </summary>
  Private Function ShowForm(answer As DialogResult) As Form1
    m_Answer = answer
    Dim f As New Form1()
    m_Forms.Add(f)
    f.Show()
    Return f
  End Function

  ''' <summary>
  ''' The search includes nested containers. A missing name fails on the (0) index, and a control of
  ''' the wrong type fails the DirectCast.
  ''' </summary>
  Private Shared Function Find(Of T As Control)(f As Form1, name As String) As T
    Return DirectCast(f.Controls.Find(name, True)(0), T)
  End Function

  ''' <summary>
  ''' TextBox1 holds the XML that the save buttons write, so tests compare files against it.
  ''' </summary>
  Private Shared Function Preview(f As Form1) As String
    Return Find(Of TextBox)(f, "TextBox1").Text
  End Function

  ''' <summary>
  ''' WINDIR uses the path twain_32/sceye6_twain, and the other two variables use SceyeTwain. For
  ''' example, ConfigFile("APPDATA") gives m_Root\APPDATA\SceyeTwain\TwainConfigPassPA.txt.
  ''' </summary>
  Private Function ConfigFile(variable As String) As String
    Dim folder As String = If(variable = "WINDIR", "twain_32/sceye6_twain", "SceyeTwain")
    Return Path.Combine(m_Root, variable, folder, "TwainConfigPassPA.txt")
  End Function

  ''' <summary>
  ''' File.WriteAllText does not create missing folders, so the folder is made first.
  ''' </summary>
  Private Sub WriteConfigFile(variable As String, xml As String)
    Directory.CreateDirectory(Path.GetDirectoryName(ConfigFile(variable)))
    File.WriteAllText(ConfigFile(variable), xml)
  End Sub

  ''' <summary>
  ''' With no saved files, Load asks nothing. The default preview already holds PictureBrightness 6
  ''' and ContrastPassPA 0, but no Light element.
  ''' </summary>
  <Fact>
  Public Sub Start_FillsEveryListAndShowsThePreview()
    Dim f As Form1 = ShowForm(DialogResult.Yes)

    Assert.Equal("TwainConfigApp Pass/PA", f.Text)
    For Each name As String In {"CB_IgnoreGuilessParam", "CB_Light", "CB_Laser", "CB_Colormode", "CB_Brightness",
        "CB_Contrast", "CB_Resolution", "CB_Filter", "CB_Autocrop", "CB_Rotation", "CB_ManualSelectionEnabled",
        "CB_PageFormatCorrection", "CB_NoiseRemoval", "CB_ContrastCorrection", "CB_BrightnessCorrection",
        "CB_ContrastPassPA", "CB_PictureBrightness", "CB_PictureSharpen"}
      Assert.True(Find(Of ComboBox)(f, name).SelectedIndex >= 0, name & " has no selection")
    Next
    Assert.StartsWith("<TwainConfiguration>", Preview(f))
    Assert.Contains("<PictureBrightness>6</PictureBrightness>", Preview(f))
    Assert.Contains("<ContrastPassPA>0</ContrastPassPA>", Preview(f))
    Assert.DoesNotContain("<Light>", Preview(f))
    Assert.False(Find(Of TableLayoutPanel)(f, "TableLayoutPanel2").Visible)
    ' An untouched form closes without asking.
    f.Close()
    Assert.True(f.IsDisposed)
    Assert.Empty(m_Titles)
  End Sub

  ''' <summary>
  ''' The written value is not the list index. For example, CB_Light at index 2 writes 1, and
  ''' CB_Brightness at index 1 writes 65536.
  ''' </summary>
  <Theory>
  <InlineData("CB_Light", 2, "<Light>1</Light>")>
  <InlineData("CB_Laser", 1, "<Laser>0</Laser>")>
  <InlineData("CB_Colormode", 3, "<Colormode>3</Colormode>")>
  <InlineData("CB_Brightness", 1, "<Brightness>65536</Brightness>")>
  <InlineData("CB_Brightness", 5, "<Brightness>3</Brightness>")>
  <InlineData("CB_Contrast", 4, "<Contrast>30</Contrast>")>
  <InlineData("CB_Resolution", 3, "<Resolution>300</Resolution>")>
  <InlineData("CB_Filter", 1, "<Filter>0</Filter>")>
  <InlineData("CB_Filter", 3, "<Filter>3</Filter>")>
  <InlineData("CB_IgnoreGuilessParam", 1, "<IgnoreGuilessCommand>1</IgnoreGuilessCommand>")>
  <InlineData("CB_Autocrop", 2, "<Autocrop>1</Autocrop>")>
  <InlineData("CB_Autocrop", 3, "<Autocrop>3</Autocrop>")>
  <InlineData("CB_Rotation", 4, "<Rotation>3</Rotation>")>
  <InlineData("CB_NoiseRemoval", 2, "<NoiseRemoval>2</NoiseRemoval>")>
  <InlineData("CB_ContrastPassPA", 5, "<ContrastPassPA>5</ContrastPassPA>")>
  <InlineData("CB_PictureBrightness", 8, "<PictureBrightness>8</PictureBrightness>")>
  Public Sub Preview_WritesEachListByItsRule(list As String, index As Integer, element As String)
    Dim f As Form1 = ShowForm(DialogResult.Yes)
    Dim combo As ComboBox = Find(Of ComboBox)(f, list)

    combo.SelectedIndex = index
    Assert.Contains(element, Preview(f))

    ' A list with a "not set" entry writes no element for it.
    If combo.Items(0).ToString() = "(Wert nicht gesetzt)" Then
      combo.SelectedIndex = 0
      ' Only the opening tag is checked: "<Light>1</Light>" is cut after its first ">" to give
      ' "<Light>", so no value of that element may appear at all.
      Assert.DoesNotContain(element.Substring(0, element.IndexOf(">"c) + 1), Preview(f))
    End If
  End Sub

  ''' <summary>
  ''' Index 2 turns the margin panel on, and NumericUpDown1 feeds ManualSelection_Left. The other
  ''' margins keep their defaults of 0, 100 and 100.
  ''' </summary>
  <Fact>
  Public Sub ManualSelection_ShowsAndWritesMarginsOnlyWhileActive()
    Dim f As Form1 = ShowForm(DialogResult.Yes)
    Dim mode As ComboBox = Find(Of ComboBox)(f, "CB_ManualSelectionEnabled")

    mode.SelectedIndex = 2
    Find(Of NumericUpDown)(f, "NumericUpDown1").Value = 7
    Assert.True(Find(Of TableLayoutPanel)(f, "TableLayoutPanel2").Visible)
    Assert.Contains("<ManualSelectionEnabled>1</ManualSelectionEnabled>", Preview(f))
    Assert.Contains("<ManualSelection_Left>7</ManualSelection_Left>", Preview(f))
    Assert.Contains("<ManualSelection_Top>0</ManualSelection_Top>", Preview(f))
    Assert.Contains("<ManualSelection_Right>100</ManualSelection_Right>", Preview(f))
    Assert.Contains("<ManualSelection_Bottom>100</ManualSelection_Bottom>", Preview(f))

    ' Index 1 writes 0 and drops all four margin elements, whatever the spinners hold.
    mode.SelectedIndex = 1
    Assert.False(Find(Of TableLayoutPanel)(f, "TableLayoutPanel2").Visible)
    Assert.Contains("<ManualSelectionEnabled>0</ManualSelectionEnabled>", Preview(f))
    Assert.DoesNotContain("ManualSelection_", Preview(f))
  End Sub

  ''' <summary>
  ''' The file gets the preview text unchanged. Closing afterwards asks nothing, which shows that
  ''' saving clears the form's unsaved state.
  ''' </summary>
  <Fact>
  Public Sub SaveToUserFolder_WritesThePreviewAndCloseAsksNothing()
    Dim f As Form1 = ShowForm(DialogResult.Yes)
    Find(Of ComboBox)(f, "CB_Resolution").SelectedIndex = 2

    Find(Of Button)(f, "Button1").PerformClick()

    Assert.Equal(Preview(f), File.ReadAllText(ConfigFile("APPDATA")))
    Assert.Contains("<Resolution>200</Resolution>", File.ReadAllText(ConfigFile("APPDATA")))
    f.Close()
    Assert.True(f.IsDisposed)
    Assert.Empty(m_Titles)
  End Sub

  ''' <summary>
  ''' A later save to one folder leaves the earlier file alone: PROGRAMDATA keeps Colormode 1 after
  ''' WINDIR is written with 2, and APPDATA is never touched.
  ''' </summary>
  <Fact>
  Public Sub SaveToMachineAndTwainFolders_EachButtonWritesItsOwnFolder()
    Dim f As Form1 = ShowForm(DialogResult.Yes)
    Find(Of ComboBox)(f, "CB_Colormode").SelectedIndex = 1

    Find(Of Button)(f, "Button2").PerformClick()
    Assert.Equal(Preview(f), File.ReadAllText(ConfigFile("PROGRAMDATA")))
    Assert.False(File.Exists(ConfigFile("WINDIR")))

    Find(Of ComboBox)(f, "CB_Colormode").SelectedIndex = 2
    Find(Of Button)(f, "Button3").PerformClick()
    Assert.Contains("<Colormode>2</Colormode>", File.ReadAllText(ConfigFile("WINDIR")))
    Assert.Contains("<Colormode>1</Colormode>", File.ReadAllText(ConfigFile("PROGRAMDATA")))
    Assert.False(File.Exists(ConfigFile("APPDATA")))
  End Sub

  ''' <summary>
  ''' This is a round trip. Every list and all four margins are set and saved to the user folder, so
  ''' closing that form asks nothing. The second form then asks exactly once and, answered Yes,
  ''' rebuilds the same selections and preview.
  ''' </summary>
  <Fact>
  Public Sub LoadAtStart_YesRestoresWhatWasSaved()
    Dim saved As Form1 = ShowForm(DialogResult.Yes)
    Dim selections As New Dictionary(Of String, Integer) From {
      {"CB_IgnoreGuilessParam", 1}, {"CB_Light", 1}, {"CB_Laser", 2}, {"CB_Colormode", 2}, {"CB_Brightness", 29},
      {"CB_Contrast", 11}, {"CB_Resolution", 4}, {"CB_Filter", 3}, {"CB_Autocrop", 3}, {"CB_Rotation", 3},
      {"CB_ManualSelectionEnabled", 2}, {"CB_PageFormatCorrection", 1}, {"CB_NoiseRemoval", 3},
      {"CB_ContrastCorrection", 10}, {"CB_BrightnessCorrection", 4}, {"CB_ContrastPassPA", 9},
      {"CB_PictureBrightness", 12}, {"CB_PictureSharpen", 7}}
    For Each pair In selections
      Find(Of ComboBox)(saved, pair.Key).SelectedIndex = pair.Value
    Next
    Find(Of NumericUpDown)(saved, "NumericUpDown1").Value = 11
    Find(Of NumericUpDown)(saved, "NumericUpDown2").Value = 22
    Find(Of NumericUpDown)(saved, "NumericUpDown3").Value = 33
    Find(Of NumericUpDown)(saved, "NumericUpDown4").Value = 44
    Find(Of Button)(saved, "Button1").PerformClick()
    Dim savedPreview As String = Preview(saved)
    saved.Close()

    Dim loaded As Form1 = ShowForm(DialogResult.Yes)

    Assert.Equal({"Konfiguration gefunden"}, m_Titles)
    For Each pair In selections
      Assert.Equal(pair.Value, Find(Of ComboBox)(loaded, pair.Key).SelectedIndex)
    Next
    Assert.Equal(savedPreview, Preview(loaded))
    loaded.Close()
    ' The restored form counts as unchanged, so closing it adds no second question.
    Assert.True(loaded.IsDisposed)
    Assert.Single(m_Titles)
  End Sub

  ''' <summary>
  ''' Colormode 7, Brightness 28, Contrast 55, Resolution 150, Filter 2 and Rotation 4 all leave
  ''' their lists at index 0. Light 0 maps to index 1, Left 250 ends at 100, Top -5 ends at 0, and
  ''' the unknown element raises no dialog.
  ''' </summary>
  <Fact>
  Public Sub LoadAtStart_IgnoresUnknownValuesAndClampsMargins()
    WriteConfigFile("APPDATA",
      "<TwainConfiguration><Colormode>7</Colormode><Brightness>28</Brightness><Contrast>55</Contrast>" &
      "<Resolution>150</Resolution><Filter>2</Filter><Rotation>4</Rotation><Light>0</Light>" &
      "<ManualSelection_Left>250</ManualSelection_Left><ManualSelection_Top>-5</ManualSelection_Top>" &
      "<Unknown>1</Unknown></TwainConfiguration>")

    Dim f As Form1 = ShowForm(DialogResult.Yes)

    For Each name As String In {"CB_Colormode", "CB_Brightness", "CB_Contrast", "CB_Resolution", "CB_Filter", "CB_Rotation"}
      Assert.Equal(0, Find(Of ComboBox)(f, name).SelectedIndex)
    Next
    Assert.Equal(1, Find(Of ComboBox)(f, "CB_Light").SelectedIndex)
    Assert.Equal(100D, Find(Of NumericUpDown)(f, "NumericUpDown1").Value)
    Assert.Equal(0D, Find(Of NumericUpDown)(f, "NumericUpDown2").Value)
  End Sub

  ''' <summary>
  ''' Both files exist, but only one question comes, so refusing the first file does not lead on to
  ''' the second. Refusing also leaves the form unchanged, so Close asks nothing.
  ''' </summary>
  <Fact>
  Public Sub LoadAtStart_NoKeepsDefaultsAndOffersOnlyTheFirstFile()
    For Each variable As String In {"APPDATA", "PROGRAMDATA"}
      WriteConfigFile(variable, "<TwainConfiguration><Light>1</Light></TwainConfiguration>")
    Next

    Dim f As Form1 = ShowForm(DialogResult.No)

    Assert.Equal({"Konfiguration gefunden"}, m_Titles)
    Assert.Equal(0, Find(Of ComboBox)(f, "CB_Light").SelectedIndex)
    f.Close()
    Assert.True(f.IsDisposed)
    Assert.Single(m_Titles)
  End Sub

  ''' <summary>
  ''' The TWAIN folder file is used only when no machine-wide file exists. Laser 0 selects index 1,
  ''' and Laser 1 selects index 2.
  ''' </summary>
  <Theory>
  <InlineData(True)>
  <InlineData(False)>
  Public Sub LoadAtStart_MachineWideComesBeforeTwainFolder(withMachineWideFile As Boolean)
    If withMachineWideFile Then
      WriteConfigFile("PROGRAMDATA", "<TwainConfiguration><Laser>0</Laser></TwainConfiguration>")
    End If
    WriteConfigFile("WINDIR", "<TwainConfiguration><Laser>1</Laser></TwainConfiguration>")

    Dim f As Form1 = ShowForm(DialogResult.Yes)

    Assert.Equal(If(withMachineWideFile, 1, 2), Find(Of ComboBox)(f, "CB_Laser").SelectedIndex)
  End Sub

  ''' <summary>
  ''' A changed form asks "Programm beenden" on Close. No cancels the close and keeps the window
  ''' visible, and a second Close answered Yes disposes it.
  ''' </summary>
  <Fact>
  Public Sub CloseWithUnsavedChanges_NoKeepsTheWindowYesClosesIt()
    Dim f As Form1 = ShowForm(DialogResult.No)
    Find(Of ComboBox)(f, "CB_Rotation").SelectedIndex = 2

    f.Close()
    Assert.Equal({"Programm beenden"}, m_Titles)
    Assert.False(f.IsDisposed)
    Assert.True(f.Visible)

    m_Answer = DialogResult.Yes
    f.Close()
    Assert.Equal(2, m_Titles.Count)
    Assert.True(f.IsDisposed)
  End Sub

  <Fact>
  Public Sub SaveWhereTheFolderCannotBeCreated_ShowsErrorAndKeepsTheFormChanged()
    ' A file where the user folder should be makes creating SceyeTwain below it fail.
    Dim blocked As String = Path.Combine(m_Root, "blocked")
    ' A plain file under the blocked path makes creating the SceyeTwain folder below it fail. Load
    ' already reports this once as "Fehler", which is answered with OK.
    File.WriteAllText(blocked, "")
    Environment.SetEnvironmentVariable("APPDATA", blocked)
    Dim f As Form1 = ShowForm(DialogResult.OK)
    Assert.Equal({"Fehler"}, m_Titles)
    Find(Of ComboBox)(f, "CB_Light").SelectedIndex = 1

    ' The failed save adds a second "Fehler", writes no file anywhere under the root and leaves
    ' the change unsaved.
    Find(Of Button)(f, "Button1").PerformClick()

    Assert.Equal({"Fehler", "Fehler"}, m_Titles)
    Assert.Empty(Directory.GetFiles(m_Root, "TwainConfigPassPA.txt", SearchOption.AllDirectories))
    m_Answer = DialogResult.No
    ' Close still asks, and No keeps the form open. Dispose later closes it with Yes.
    f.Close()
    Assert.Equal("Programm beenden", m_Titles.Last())
    Assert.False(f.IsDisposed)
  End Sub

End Class
