' Edits a scanner driver configuration through a form of drop-down lists and four numeric
' spinners. Every change to a control rebuilds an XML fragment into TextBox1 and marks the form as
' changed. The save buttons write that text to TwainConfigPassPA.txt in one of three folders. On
' load, the first existing file is offered for import, searching the AppData, ProgramData and
' Windows twain folders in that order. Reading the file maps the stored values back to list
' indices, which fires the same change handlers, so the dirty flag is cleared afterwards.
Imports System.Xml
Imports System.Text
Imports System.Security.Principal

Public Class Form1

  ''' <summary>
  ''' True when TextBox1 holds generated text that has not yet been saved. Set by every XML rebuild,
  ''' cleared after saving and after loading. Checked when the form closes.
  ''' </summary>
  Private m_bDirty As Boolean

  ''' <summary>
  ''' The three folders where the configuration file can be saved and searched. GetTwainConfigPath
  ''' resolves each one to a directory.
  ''' </summary>
  Private Enum TwainConfigPaths
    AppData
    ProgramData
    TwainFolder
  End Enum

  ''' <summary>
  ''' Returns True only if the current Windows identity is in the built-in Administrators role.
  ''' InitDialog uses it to decide whether the two save buttons for the system folders are enabled.
  ''' </summary>
  Public Function CheckAdminRights() As Boolean
    Dim RetVal As Boolean = False

    Dim WI As WindowsIdentity = WindowsIdentity.GetCurrent()
    Dim WP As New WindowsPrincipal(WI)
    RetVal = WP.IsInRole(WindowsBuiltInRole.Administrator)

    Return RetVal
  End Function

  ''' <summary>
  ''' Builds the folder path from an environment variable and creates the folder if it is missing.
  ''' Even a read-only lookup therefore creates the folder. If creation fails, the error is shown in
  ''' a message box and an empty string is returned.
  ''' </summary>
  Private Function GetTwainConfigPath(ByVal conf_path As TwainConfigPaths) As String
    Dim RetVal As String = ""

    Select Case conf_path
      Case TwainConfigPaths.AppData
        Dim path As String = Environment.GetEnvironmentVariable("APPDATA")
        path &= "\SceyeTwain"
        ' Each branch repeats the same check-create-or-blank steps. Only the base variable and the
        ' subfolder differ.
        If IO.Directory.Exists(path) = False Then
          Try
            IO.Directory.CreateDirectory(path)
          Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Fehler")
            ' Callers rely on the empty result. WriteXmlFile's Directory.Exists check is False for
            ' "", so nothing is written.
            path = ""
          End Try
        End If
        RetVal = path
      Case TwainConfigPaths.ProgramData
        Dim path As String = Environment.GetEnvironmentVariable("PROGRAMDATA")
        path &= "\SceyeTwain"
        If IO.Directory.Exists(path) = False Then
          Try
            IO.Directory.CreateDirectory(path)
          Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Fehler")
            path = ""
          End Try
        End If
        RetVal = path
      Case TwainConfigPaths.TwainFolder
        Dim path As String = Environment.GetEnvironmentVariable("WINDIR")
        ' This folder sits under the Windows directory. The button that writes here is disabled
        ' for users who are not administrators.
        path &= "\twain_32\sceye6_twain"
        If IO.Directory.Exists(path) = False Then
          Try
            IO.Directory.CreateDirectory(path)
          Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Fehler")
            path = ""
          End Try
        End If
        RetVal = path
    End Select

    Return RetVal
  End Function

  ''' <summary>
  ''' Fills every drop-down and selects its default entry. Each SelectedIndex assignment fires that
  ''' control's change handler, which rebuilds the XML at once. Form1_Load must therefore clear the
  ''' dirty flag after this runs.
  ''' </summary>
  Private Sub InitDialog()

    ' Index 0 "(Wert nicht gesetzt)" means the setting is left out of the XML. Every list that
    ' starts with this entry is written with an offset of one.
    CB_Light.Items.Add("(Wert nicht gesetzt)")
    CB_Light.Items.Add("Licht aus")
    CB_Light.Items.Add("Licht ein")
    CB_Light.SelectedIndex = 0

    CB_Laser.Items.Add("(Wert nicht gesetzt)")
    CB_Laser.Items.Add("Laser aus")
    CB_Laser.Items.Add("Laser ein")
    CB_Laser.SelectedIndex = 0

    CB_Colormode.Items.Add("(Wert nicht gesetzt)")
    CB_Colormode.Items.Add("Farbe")
    CB_Colormode.Items.Add("Graustufen")
    CB_Colormode.Items.Add("Schwarz-Weiß")
    CB_Colormode.SelectedIndex = 0

    CB_Brightness.Items.Add("(Wert nicht gesetzt)")
    CB_Brightness.Items.Add("Automatik")
    ' Index 1 is the automatic mode. Indices 2 to 29 stand for levels 0 to 27, so index 7 shows
    ' "Helligkeit 5" and is written as 5.
    For i As Integer = 0 To 27
      CB_Brightness.Items.Add("Helligkeit " & i)
    Next
    CB_Brightness.SelectedIndex = 0

    CB_Contrast.Items.Add("(Wert nicht gesetzt)")
    ' Entries run from "Kontrast 0" to "Kontrast 100" in steps of ten, at indices 1 to 11.
    For i As Integer = 0 To 10
      CB_Contrast.Items.Add("Kontrast " & (i * 10))
    Next
    CB_Contrast.SelectedIndex = 0

    CB_Resolution.Items.Add("(Wert nicht gesetzt)")
    CB_Resolution.Items.Add("100 dpi")
    CB_Resolution.Items.Add("200 dpi")
    CB_Resolution.Items.Add("300 dpi")
    CB_Resolution.Items.Add("400 dpi")
    CB_Resolution.SelectedIndex = 0

    CB_Filter.Items.Add("(Wert nicht gesetzt)")
    CB_Filter.Items.Add("kein Filter")
    CB_Filter.Items.Add("Textfilter (schnell)")
    CB_Filter.Items.Add("Grafik+Text Filter")
    CB_Filter.SelectedIndex = 0

    CB_IgnoreGuilessParam.Items.Add("(Wert nicht gesetzt)")
    CB_IgnoreGuilessParam.Items.Add("Dialog immer anzeigen")
    CB_IgnoreGuilessParam.SelectedIndex = 0

    CB_Autocrop.Items.Add("(Wert nicht gesetzt)")
    CB_Autocrop.Items.Add("autom. Zuschnitt nicht aktiv")
    CB_Autocrop.Items.Add("autom. Zuschnitt aktiv")
    CB_Autocrop.Items.Add("autom. Zuschnitt mit i. Randentfernung aktiv")
    CB_Autocrop.SelectedIndex = 0

    CB_Rotation.Items.Add("(Wert nicht gesetzt)")
    CB_Rotation.Items.Add("keine Rotation")
    CB_Rotation.Items.Add("Drehung um 90°")
    CB_Rotation.Items.Add("Drehung um 180°")
    CB_Rotation.Items.Add("Drehung um 270°")
    CB_Rotation.SelectedIndex = 0

    CB_ManualSelectionEnabled.Items.Add("(Wert nicht gesetzt)")
    CB_ManualSelectionEnabled.Items.Add("keine manuelle Selektion")
    CB_ManualSelectionEnabled.Items.Add("manuelle Selektion aktiv")
    CB_ManualSelectionEnabled.SelectedIndex = 0

    ' This list and the following correction lists have no "not set" entry, so their raw index is
    ' always written. Until their selection is set further down, they report -1. The ">= 0" checks
    ' in CreateXmlConfiguration skip them during the earlier rebuilds that fire while this method
    ' runs.
    CB_PageFormatCorrection.Items.Add("deaktiviert")
    CB_PageFormatCorrection.Items.Add("aktiviert")

    CB_BrightnessCorrection.Items.Add("deaktiviert")
    CB_BrightnessCorrection.Items.Add("-50")
    CB_BrightnessCorrection.Items.Add("-40")
    CB_BrightnessCorrection.Items.Add("-30")
    CB_BrightnessCorrection.Items.Add("-20")
    CB_BrightnessCorrection.Items.Add("-10")
    CB_BrightnessCorrection.Items.Add("+10")
    CB_BrightnessCorrection.Items.Add("+20")
    CB_BrightnessCorrection.Items.Add("+30")
    CB_BrightnessCorrection.Items.Add("+40")
    CB_BrightnessCorrection.Items.Add("+50")

    CB_ContrastCorrection.Items.Add("deaktiviert")
    CB_ContrastCorrection.Items.Add("0.5")
    CB_ContrastCorrection.Items.Add("0.6")
    CB_ContrastCorrection.Items.Add("0.7")
    CB_ContrastCorrection.Items.Add("0.8")
    CB_ContrastCorrection.Items.Add("0.9")
    CB_ContrastCorrection.Items.Add("1.1")
    CB_ContrastCorrection.Items.Add("1.2")
    CB_ContrastCorrection.Items.Add("1.3")
    CB_ContrastCorrection.Items.Add("1.4")
    CB_ContrastCorrection.Items.Add("1.5")

    CB_NoiseRemoval.Items.Add("deaktiviert")
    CB_NoiseRemoval.Items.Add("sanft")
    CB_NoiseRemoval.Items.Add("mittel")
    CB_NoiseRemoval.Items.Add("stark")
    CB_NoiseRemoval.SelectedIndex = 0

    CB_ContrastCorrection.SelectedIndex = 0
    CB_BrightnessCorrection.SelectedIndex = 0
    CB_PageFormatCorrection.SelectedIndex = 0

    ' Holds the same labels as CB_Contrast but without the "not set" entry. Its raw index 0 to 10
    ' is stored, not the contrast value.
    For i As Integer = 0 To 10
      CB_ContrastPassPA.Items.Add("Kontrast " & (i * 10))
    Next
    CB_ContrastPassPA.SelectedIndex = 0

    CB_PictureBrightness.Items.Add("-30")
    CB_PictureBrightness.Items.Add("-25")
    CB_PictureBrightness.Items.Add("-20")
    CB_PictureBrightness.Items.Add("-15")
    CB_PictureBrightness.Items.Add("-10")
    CB_PictureBrightness.Items.Add("-5")
    CB_PictureBrightness.Items.Add("0")
    CB_PictureBrightness.Items.Add("+5")
    CB_PictureBrightness.Items.Add("+10")
    CB_PictureBrightness.Items.Add("+15")
    CB_PictureBrightness.Items.Add("+20")
    CB_PictureBrightness.Items.Add("+25")
    CB_PictureBrightness.Items.Add("+30")
    ' Index 6 is the "0" entry, the middle of the thirteen steps from -30 to +30.
    CB_PictureBrightness.SelectedIndex = 6

    CB_PictureSharpen.Items.Add("aus")
    CB_PictureSharpen.Items.Add("Stufe 1")
    CB_PictureSharpen.Items.Add("Stufe 2")
    CB_PictureSharpen.Items.Add("Stufe 3")
    CB_PictureSharpen.Items.Add("Stufe 4")
    CB_PictureSharpen.Items.Add("Stufe 5")
    CB_PictureSharpen.Items.Add("Stufe 6")
    CB_PictureSharpen.Items.Add("Stufe 7")
    CB_PictureSharpen.SelectedIndex = 0

    ' Button2 and Button3 save under PROGRAMDATA and WINDIR. Both are disabled without the
    ' Administrators role. Button1, which saves per user under APPDATA, stays enabled.
    If CheckAdminRights() = False Then
      Button2.Enabled = False
      Button3.Enabled = False
    End If

  End Sub

  ''' <summary>
  ''' Asks for confirmation only while m_bDirty is set. Answering No cancels the close; any other
  ''' answer lets the form close.
  ''' </summary>
  Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    If m_bDirty = True Then
      If MsgBox("Änderungen wurden noch nicht gespeichert." & vbNewLine & "Trotzdem beenden ?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "Programm beenden") = MsgBoxResult.No Then
        e.Cancel = True
      End If
    End If
  End Sub

  ''' <summary>
  ''' Populates the dialog, resets the dirty flag, then offers to import the first configuration
  ''' file found.
  ''' </summary>
  Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    Call InitDialog()

    ' Needed because the SelectedIndex assignments in InitDialog already triggered
    ' CreateXmlConfiguration, which set the flag to True.
    m_bDirty = False

    ' Resolving these paths also creates any missing folders. A failed creation shows an error box
    ' before any file is looked up.
    Dim strAppDataPath As String = GetTwainConfigPath(TwainConfigPaths.AppData) & "\TwainConfigPassPA.txt"
    Dim strProgramDataPath As String = GetTwainConfigPath(TwainConfigPaths.ProgramData) & "\TwainConfigPassPA.txt"
    Dim strTwainFolderPath As String = GetTwainConfigPath(TwainConfigPaths.TwainFolder) & "\TwainConfigPassPA.txt"
    ' Only the first existing file in the order AppData, ProgramData, Windows twain folder is
    ' offered. If the user declines, the defaults stay and the other locations are not tried.
    If IO.File.Exists(strAppDataPath) Then
      If MsgBox("Eine Konfigurationsdatei wurde gefunden: " & vbNewLine & strAppDataPath & vbNewLine & vbNewLine & "Möchten Sie die Werte übernehmen ?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Konfiguration gefunden") = MsgBoxResult.Yes Then
        ReadXmlFile(strAppDataPath)
      End If
    ElseIf IO.File.Exists(strProgramDataPath) Then
      If MsgBox("Eine Konfigurationsdatei wurde gefunden: " & vbNewLine & strProgramDataPath & vbNewLine & vbNewLine & "Möchten Sie die Werte übernehmen ?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Konfiguration gefunden") = MsgBoxResult.Yes Then
        ReadXmlFile(strProgramDataPath)
      End If
    ElseIf IO.File.Exists(strTwainFolderPath) Then
      If MsgBox("Eine Konfigurationsdatei wurde gefunden: " & vbNewLine & strTwainFolderPath & vbNewLine & vbNewLine & "Möchten Sie die Werte übernehmen ?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Konfiguration gefunden") = MsgBoxResult.Yes Then
        ReadXmlFile(strTwainFolderPath)
      End If
    End If
  End Sub

  ''' <summary>
  ''' The four coordinate spinners in TableLayoutPanel2 are shown only for index 2, "manuelle
  ''' Selektion aktiv". That matches the only case in which CreateXmlConfiguration writes them.
  ''' </summary>
  Private Sub CB_ManualSelectionEnabled_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_ManualSelectionEnabled.SelectedIndexChanged
    If CB_ManualSelectionEnabled.SelectedIndex = 2 Then
      TableLayoutPanel2.Visible = True
    Else
      TableLayoutPanel2.Visible = False
    End If
    Call CreateXmlConfiguration()
  End Sub

  ''' <summary>
  ''' Rebuilds the entire configuration from the current control state into TextBox1, one element
  ''' per setting that has a value. It is called by every change handler, so the text always mirrors
  ''' the controls. It also sets m_bDirty even when nothing actually changed.
  ''' </summary>
  Private Sub CreateXmlConfiguration()
    Dim buffer As New StringBuilder()
    Dim setting As XmlWriterSettings = New XmlWriterSettings
    setting.Indent = True
    setting.IndentChars = vbTab
    setting.Encoding = Encoding.UTF8
    setting.OmitXmlDeclaration = True
    ' The output is a bare element with no XML declaration. ReadXmlFile later loads it back as a
    ' document with a single TwainConfiguration root.
    setting.ConformanceLevel = ConformanceLevel.Fragment
    Dim writer As XmlWriter = XmlWriter.Create(buffer, setting)
    writer.WriteStartElement("TwainConfiguration")
    'Light
    If CB_Light.SelectedIndex > 0 Then
      ' Index 1 "aus" is written as 0 and index 2 "ein" as 1. Laser below uses the same offset.
      writer.WriteElementString("Light", CB_Light.SelectedIndex - 1)
    End If
    'Laser
    If CB_Laser.SelectedIndex > 0 Then
      writer.WriteElementString("Laser", CB_Laser.SelectedIndex - 1)
    End If
    'Colormode
    If CB_Colormode.SelectedIndex > 0 Then
      ' Written without an offset: 1 color, 2 grayscale, 3 black and white. ReadXmlFile accepts
      ' exactly these three values.
      writer.WriteElementString("Colormode", CB_Colormode.SelectedIndex)
    End If
    'Brightness
    If CB_Brightness.SelectedIndex > 0 Then
      Dim Brightness As Integer = 0
      ' Index 1, the automatic mode, is written as the fixed value 65536. For example, index 7
      ' gives 7 - 2 = 5.
      If CB_Brightness.SelectedIndex = 1 Then
        Brightness = 65536
      Else
        Brightness = CB_Brightness.SelectedIndex - 2
      End If
      writer.WriteElementString("Brightness", Brightness)
    End If
    'Contrast
    If CB_Contrast.SelectedIndex > 0 Then
      ' For example, index 4 "Kontrast 30" gives (4 - 1) * 10 = 30.
      writer.WriteElementString("Contrast", (CB_Contrast.SelectedIndex - 1) * 10)
    End If
    'Resolution
    If CB_Resolution.SelectedIndex > 0 Then
      ' Index 3 gives 3 * 100 = 300. The four entries cover 100 to 400 dpi.
      writer.WriteElementString("Resolution", CB_Resolution.SelectedIndex * 100)
    End If
    'Filter
    If CB_Filter.SelectedIndex > 0 Then
      ' The stored codes are 0, 1 and 3, not consecutive indices. ReadXmlFile maps these same
      ' three codes back. Autocrop uses the same 0, 1, 3 scheme.
      Select Case CB_Filter.SelectedIndex
        Case 1
          writer.WriteElementString("Filter", "0")
        Case 2
          writer.WriteElementString("Filter", "1")
        Case 3
          writer.WriteElementString("Filter", "3")
      End Select
    End If
    'Ignore Guiless Params
    If CB_IgnoreGuilessParam.SelectedIndex > 0 Then
      ' There is only one choice besides "not set", so this element is either "1" or absent.
      Select Case CB_IgnoreGuilessParam.SelectedIndex
        Case 1
          writer.WriteElementString("IgnoreGuilessCommand", "1")
      End Select
    End If
    'Autocrop
    If CB_Autocrop.SelectedIndex > 0 Then
      Select Case CB_Autocrop.SelectedIndex
        Case 1
          writer.WriteElementString("Autocrop", "0")
        Case 2
          writer.WriteElementString("Autocrop", "1")
        Case 3
          writer.WriteElementString("Autocrop", "3")
      End Select
    End If
    'Rotation
    If CB_Rotation.SelectedIndex > 0 Then
      ' Index 1 to 4 is written as 0 to 3: no rotation, then 90, 180 and 270 degrees.
      writer.WriteElementString("Rotation", CB_Rotation.SelectedIndex - 1)
    End If
    'ManualSelectionEnabled
    If CB_ManualSelectionEnabled.SelectedIndex > 0 Then
      ' 0 means disabled and 1 means enabled. The four coordinates follow only in the enabled
      ' case, taken from the spinner values.
      writer.WriteElementString("ManualSelectionEnabled", CB_ManualSelectionEnabled.SelectedIndex - 1)
      If CB_ManualSelectionEnabled.SelectedIndex = 2 Then
        writer.WriteElementString("ManualSelection_Left", NumericUpDown1.Value)
        writer.WriteElementString("ManualSelection_Top", NumericUpDown2.Value)
        writer.WriteElementString("ManualSelection_Right", NumericUpDown3.Value)
        writer.WriteElementString("ManualSelection_Bottom", NumericUpDown4.Value)
      End If
    End If
    'PageFormatCorrection
    If CB_PageFormatCorrection.SelectedIndex >= 0 Then
      ' These settings have no "not set" entry, so their index is written as is whenever the list
      ' has a selection.
      writer.WriteElementString("PageFormatCorrection", CB_PageFormatCorrection.SelectedIndex)
    End If
    'NoiseRemoval
    If CB_NoiseRemoval.SelectedIndex >= 0 Then
      writer.WriteElementString("NoiseRemoval", CB_NoiseRemoval.SelectedIndex)
    End If
    'BrightnessCorrection
    If CB_BrightnessCorrection.SelectedIndex >= 0 Then
      writer.WriteElementString("BrightnessCorrection", CB_BrightnessCorrection.SelectedIndex)
    End If
    'ContrastCorrection
    If CB_ContrastCorrection.SelectedIndex >= 0 Then
      writer.WriteElementString("ContrastCorrection", CB_ContrastCorrection.SelectedIndex)
    End If
    'ContrastPassPA
    If CB_ContrastPassPA.SelectedIndex >= 0 Then
      writer.WriteElementString("ContrastPassPA", CB_ContrastPassPA.SelectedIndex)
    End If
    'PictureBrightness
    If CB_PictureBrightness.SelectedIndex >= 0 Then
      writer.WriteElementString("PictureBrightness", CB_PictureBrightness.SelectedIndex)
    End If
    'PictureSharpen
    If CB_PictureSharpen.SelectedIndex >= 0 Then
      writer.WriteElementString("PictureSharpen", CB_PictureSharpen.SelectedIndex)
    End If
    ' Flushing and closing pushes all pending output into the StringBuilder before its text is
    ' copied.
    writer.Flush()
    writer.Close()
    TextBox1.Text = buffer.ToString
    ' Marks the change as unsaved. ReadXmlFile and WriteXmlFile reset this afterwards.
    m_bDirty = True
  End Sub

  ''' <summary>
  ''' This handler and the other change handlers below all just rebuild the XML from the whole form.
  ''' Which control changed does not matter.
  ''' </summary>
  Private Sub CB_Colormode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_Colormode.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_Brightness_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_Brightness.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_Contrast_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_Contrast.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_Resolution_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_Resolution.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_Filter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_Filter.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_IgnoreGuilessParam_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_IgnoreGuilessParam.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_Rotation_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_Rotation.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub NumericUpDown1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDown1.ValueChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub NumericUpDown2_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDown2.ValueChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub NumericUpDown3_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDown3.ValueChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub NumericUpDown4_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumericUpDown4.ValueChanged
    Call CreateXmlConfiguration()
  End Sub

  ''' <summary>
  ''' Saves per user under APPDATA. This is the only save that stays available without administrator
  ''' rights.
  ''' </summary>
  Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
    Call WriteXmlFile(GetTwainConfigPath(TwainConfigPaths.AppData))
  End Sub

  Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
    Call WriteXmlFile(GetTwainConfigPath(TwainConfigPaths.ProgramData))
  End Sub

  Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
    Call WriteXmlFile(GetTwainConfigPath(TwainConfigPaths.TwainFolder))
  End Sub

  ''' <summary>
  ''' Saves whatever TextBox1 currently holds, under the fixed file name, into an existing folder.
  ''' An empty or missing folder path writes nothing and leaves m_bDirty set.
  ''' </summary>
  Private Sub WriteXmlFile(ByVal strTargetPath As String)
    If IO.Directory.Exists(strTargetPath) Then
      ' Written as ASCII. Generated content consists of element names and numbers, so it fits that
      ' encoding.
      IO.File.WriteAllText(strTargetPath & "\TwainConfigPassPA.txt", TextBox1.Text, Encoding.ASCII)
      m_bDirty = False
    End If
  End Sub

  ''' <summary>
  ''' Loads a saved file and applies each recognised child element of the root to its control.
  ''' Unknown elements, and values outside each Select Case list, are ignored.
  ''' </summary>
  Private Sub ReadXmlFile(ByVal strPath As String)
    If IO.File.Exists(strPath) Then
      Dim doc As New XmlDataDocument
      Dim nodelist As XmlNodeList
      ' With no resolver, loading does not fetch external DTDs or entities referenced by the file.
      doc.XmlResolver = Nothing
      doc.Load(strPath)
      nodelist = doc.GetElementsByTagName("TwainConfiguration")
      ' The values are applied only if exactly one TwainConfiguration element exists. Otherwise
      ' the form is left unchanged.
      If (Not nodelist Is Nothing) AndAlso (nodelist.Count = 1) Then
        Dim node As XmlElement = nodelist(0)
        For Each xmlChild As XmlElement In node.ChildNodes
          Select Case xmlChild.Name
            Case "Light"
              ' Inverse of the write offset: a stored 0 selects index 1 "Licht aus", and 1 selects
              ' "Licht ein".
              CB_Light.SelectedIndex = CLng(xmlChild.InnerText) + 1
            Case "Laser"
              CB_Laser.SelectedIndex = CLng(xmlChild.InnerText) + 1
            Case "Colormode"
              Select Case xmlChild.InnerText
                Case "1"
                  CB_Colormode.SelectedIndex = 1
                Case "2"
                  CB_Colormode.SelectedIndex = 2
                Case "3"
                  CB_Colormode.SelectedIndex = 3
              End Select
            Case "Brightness"
              Select Case xmlChild.InnerText
                Case "65536"
                  CB_Brightness.SelectedIndex = 1
                ' 65536 selects automatic mode. Levels 0 to 27 map to index level + 2, so "5"
                ' selects index 7.
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", _
                    "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", _
                    "21", "22", "23", "24", "25", "26", "27"
                  CB_Brightness.SelectedIndex = CLng(xmlChild.InnerText) + 2
              End Select
            Case "Contrast"
              Select Case xmlChild.InnerText
                Case "0", "10", "20", "30", "40", "50", "60", "70", "80", "90", "100"
                  ' For example, "30" gives 30 / 10 + 1 = 4, "Kontrast 30". Only the eleven
                  ' multiples of ten are accepted.
                  CB_Contrast.SelectedIndex = (CLng(xmlChild.InnerText) / 10) + 1
              End Select
            Case "Resolution"
              Select Case xmlChild.InnerText
                Case "100"
                  CB_Resolution.SelectedIndex = 1
                Case "200"
                  CB_Resolution.SelectedIndex = 2
                Case "300"
                  CB_Resolution.SelectedIndex = 3
                Case "400"
                  CB_Resolution.SelectedIndex = 4
              End Select
            Case "Filter"
              Select Case xmlChild.InnerText
                Case "0"
                  CB_Filter.SelectedIndex = 1
                Case "1"
                  CB_Filter.SelectedIndex = 2
                Case "3"
                  CB_Filter.SelectedIndex = 3
              End Select
            ' Only "1" is acted on. Any other value leaves the list at "not set".
            Case "IgnoreGuilessCommand"
              If xmlChild.InnerText = "1" Then
                CB_IgnoreGuilessParam.SelectedIndex = 1
              End If
            Case "Autocrop"
              Select Case xmlChild.InnerText
                Case "0"
                  CB_Autocrop.SelectedIndex = 1
                Case "1"
                  CB_Autocrop.SelectedIndex = 2
                Case "3"
                  CB_Autocrop.SelectedIndex = 3
              End Select
            Case "Rotation"
              Select Case xmlChild.InnerText
                Case "0"
                  CB_Rotation.SelectedIndex = 1
                Case "1"
                  CB_Rotation.SelectedIndex = 2
                Case "2"
                  CB_Rotation.SelectedIndex = 3
                Case "3"
                  CB_Rotation.SelectedIndex = 4
              End Select
            Case "ManualSelectionEnabled"
              Select Case xmlChild.InnerText
                Case "0"
                  CB_ManualSelectionEnabled.SelectedIndex = 1
                Case "1"
                  CB_ManualSelectionEnabled.SelectedIndex = 2
              End Select
            Case "ManualSelection_Left"
              ' Clamped to the spinner's Minimum..Maximum, because setting Value outside that
              ' range throws.
              NumericUpDown1.Value = Math.Max(NumericUpDown1.Minimum, Math.Min(NumericUpDown1.Maximum, CLng(xmlChild.InnerText)))
            Case "ManualSelection_Top"
              NumericUpDown2.Value = Math.Max(NumericUpDown2.Minimum, Math.Min(NumericUpDown2.Maximum, CLng(xmlChild.InnerText)))
            Case "ManualSelection_Right"
              NumericUpDown3.Value = Math.Max(NumericUpDown3.Minimum, Math.Min(NumericUpDown3.Maximum, CLng(xmlChild.InnerText)))
            Case "ManualSelection_Bottom"
              NumericUpDown4.Value = Math.Max(NumericUpDown4.Minimum, Math.Min(NumericUpDown4.Maximum, CLng(xmlChild.InnerText)))
            Case "PageFormatCorrection"
              ' These settings were stored as raw list indices, so the number is assigned to
              ' SelectedIndex directly, without the case filtering used above.
              CB_PageFormatCorrection.SelectedIndex = CLng(xmlChild.InnerText)
            Case "NoiseRemoval"
              CB_NoiseRemoval.SelectedIndex = CLng(xmlChild.InnerText)
            Case "BrightnessCorrection"
              CB_BrightnessCorrection.SelectedIndex = CLng(xmlChild.InnerText)
            Case "ContrastCorrection"
              CB_ContrastCorrection.SelectedIndex = CLng(xmlChild.InnerText)
            Case "ContrastPassPA"
              CB_ContrastPassPA.SelectedIndex = CLng(xmlChild.InnerText)
            Case "PictureBrightness"
              CB_PictureBrightness.SelectedIndex = CLng(xmlChild.InnerText)
            Case "PictureSharpen"
              CB_PictureSharpen.SelectedIndex = CLng(xmlChild.InnerText)
          End Select
        Next
        ' Each SelectedIndex or Value assignment in the loop fired a handler that set the flag. A
        ' freshly loaded configuration counts as unchanged.
        m_bDirty = False
      End If
    End If
  End Sub

  Private Sub CB_Autocrop_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_Autocrop.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_BrightnessCorrection_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_BrightnessCorrection.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_ContrastCorrection_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_ContrastCorrection.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_PageFormatCorrection_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_PageFormatCorrection.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_NoiseRemoval_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_NoiseRemoval.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_Laser_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_Laser.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_Light_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_Light.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_ContrastPassPA_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_ContrastPassPA.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_PictureBrightness_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_PictureBrightness.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

  Private Sub CB_PictureSharpen_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_PictureSharpen.SelectedIndexChanged
    Call CreateXmlConfiguration()
  End Sub

End Class
