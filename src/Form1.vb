' Edits the pin numbers of active inputs kept in an XML settings file. On load it stops if a
' process with the checked name is running, takes the first of two fixed files that exists, loads
' it into a shared XmlDocument and builds one read-only port box and one editable pin box per
' active input. Backup and restore copy the file to and from the desktop, and restore reloads the
' document and rebuilds the rows. Save checks a password, then writes valid pin text into the
' document and saves it. All handlers share the document, the file path and the row list that the
' load step sets up.
Imports System.IO
Imports System.Xml

Public Class Form1
    ''' <summary>
    ''' One row per active input, where Index is the N in the InputN element names. Port and Pin
    ''' hold the values read at parse time; save reads the edited text from PinTextBox instead.
    ''' </summary>
    Private Structure InputConfig
        Public Index As Integer
        Public Port As Integer
        Public Pin As Integer
        Public PortTextBox As TextBox
        Public PinTextBox As TextBox
    End Structure

    ''' <summary>
    ''' Rows are added in ascending index order, and the count drives the vertical layout.
    ''' </summary>
    Private inputConfigs As New List(Of InputConfig)
    Private xmlFilePath As String
    Private xmlDoc As New XmlDocument()
    Private passwordTextBox As TextBox
    Private Const CORRECT_PASSWORD As String = "7410"
    Private scrollPanel As Panel

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Input Configuration Editor"
        Me.Size = New Size(400, 600)

        ' Create scroll panel and setup basic controls
        scrollPanel = New Panel()
        scrollPanel.Location = New Point(0, 0)
        scrollPanel.Size = New Size(ClientSize.Width - 20, ClientSize.Height - 20)
        scrollPanel.AutoScroll = True
        Me.Controls.Add(scrollPanel)

        ' Check if Mach3 is running
        If Process.GetProcessesByName("mach3").Length > 0 Then
            MessageBox.Show("Mach3 is currently running. Please close Mach3 and try again.",
                       "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
            Return
        End If

        ' Find and load XML file
        If File.Exists("C:\mach3\aculite.xml") Then
            xmlFilePath = "C:\mach3\aculite.xml"
        ElseIf File.Exists("C:\mach3\waterjet.xml") Then
            xmlFilePath = "C:\mach3\waterjet.xml"
        Else
            MessageBox.Show("No XML file found (aculite.xml or waterjet.xml).",
                       "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
            Return
        End If

        Try
            xmlDoc.Load(xmlFilePath)
        Catch ex As Exception
            MessageBox.Show("Error loading XML: " & ex.Message)
            Me.Close()
            Return
        End Try

        ' Add backup button first
        Dim backupButton As New Button()
        backupButton.Text = "Backup XML"
        backupButton.Location = New Point(10, 20)
        backupButton.Size = New Size(90, 30)
        AddHandler backupButton.Click, AddressOf BackupButton_Click
        scrollPanel.Controls.Add(backupButton)

        ' Add restore button next to backup button
        Dim restoreButton As New Button()
        restoreButton.Text = "Restore XML"
        restoreButton.Location = New Point(105, 20)
        restoreButton.Size = New Size(90, 30)
        AddHandler restoreButton.Click, AddressOf RestoreButton_Click
        scrollPanel.Controls.Add(restoreButton)

        ' Parse XML and create controls
        ParseXmlAndCreateControls()

        ' Password controls - directly in scrollPanel
        Dim passwordY As Integer = inputConfigs.Count * 40 + 80 ' Right below the last input row

        Dim passwordLabel As New Label()
        passwordLabel.Text = "Password:"
        passwordLabel.Location = New Point(10, passwordY)
        passwordLabel.Size = New Size(60, 20)
        scrollPanel.Controls.Add(passwordLabel)

        passwordTextBox = New TextBox()
        passwordTextBox.Location = New Point(65, passwordY)
        passwordTextBox.Size = New Size(90, 20)
        passwordTextBox.PasswordChar = "*"c
        passwordTextBox.Name = "PasswordTextBox"
        scrollPanel.Controls.Add(passwordTextBox)

        ' Save button
        Dim saveButton As New Button()
        saveButton.Text = "Save Changes"
        saveButton.Location = New Point(65, passwordY + 30)
        saveButton.Size = New Size(90, 30)
        AddHandler saveButton.Click, AddressOf SaveButton_Click
        scrollPanel.Controls.Add(saveButton)

        ' Set panel scroll area
        scrollPanel.AutoScrollMinSize = New Size(0, passwordY + 80)
    End Sub

    Private Sub ParseXmlAndCreateControls()
        inputConfigs.Clear()

        ' Clear only input-related controls
        For Each ctrl As Control In scrollPanel.Controls.OfType(Of Control)().ToList()
            If TypeOf ctrl Is Button Then
                If ctrl.Text <> "Backup XML" AndAlso
               ctrl.Text <> "Restore XML" AndAlso
               ctrl.Text <> "Save Changes" Then
                    scrollPanel.Controls.Remove(ctrl)
                End If
            ElseIf ctrl IsNot passwordTextBox AndAlso ctrl.Text <> "Password:" Then
                scrollPanel.Controls.Remove(ctrl)
            End If
        Next

        ' Probes indices 0 through 52. Only inputs whose Active text is exactly "1" get a row, and
        ' Integer.Parse throws if their Port or Pin text is not a whole number.
        For i As Integer = 0 To 52
            ' The leading // searches the whole document and returns the first match.
            Dim activeNode = xmlDoc.SelectSingleNode($"//Input{i}Active")
            If activeNode IsNot Nothing AndAlso activeNode.InnerText = "1" Then
                Dim config As New InputConfig()
                config.Index = i
                config.Port = Integer.Parse(xmlDoc.SelectSingleNode($"//Input{i}Port").InnerText)
                config.Pin = Integer.Parse(xmlDoc.SelectSingleNode($"//Input{i}Pin").InnerText)

                ' Add spacing between inputs (40 for each input)
                Dim yPos As Integer = inputConfigs.Count * 40 + 80  ' Start below buttons

                Dim label As New Label()
                label.Text = $"Input {i}"
                label.Location = New Point(10, yPos)
                label.Size = New Size(50, 20)
                scrollPanel.Controls.Add(label)

                Dim portBox As New TextBox()
                portBox.Text = config.Port.ToString()
                portBox.Location = New Point(65, yPos)
                portBox.Size = New Size(40, 20)
                portBox.Name = $"Port_{i}"
                ' Only the pin can be edited, because save writes back pins alone.
                portBox.ReadOnly = True
                scrollPanel.Controls.Add(portBox)

                Dim pinBox As New TextBox()
                pinBox.Text = config.Pin.ToString()
                pinBox.Location = New Point(110, yPos)
                pinBox.Size = New Size(40, 20)
                pinBox.Name = $"Pin_{i}"
                scrollPanel.Controls.Add(pinBox)

                config.PortTextBox = portBox
                config.PinTextBox = pinBox
                inputConfigs.Add(config)
            End If
        Next
    End Sub

    Private Sub BackupButton_Click(sender As Object, e As EventArgs)
        Try
            Dim desktopPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            Dim xmlFileName As String = Path.GetFileName(xmlFilePath)
            ' The backup keeps the live file's name with a prefix, so settings.xml becomes
            ' backup_settings.xml, and it overwrites any earlier backup.
            Dim backupPath As String = Path.Combine(desktopPath, "backup_" & xmlFileName)

            File.Copy(xmlFilePath, backupPath, True)
            MessageBox.Show("Backup created successfully at: " & backupPath)
        Catch ex As Exception
            MessageBox.Show("Error creating backup: " & ex.Message)
        End Try
    End Sub

    Private Sub RestoreButton_Click(sender As Object, e As EventArgs)
        Try
            Dim desktopPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            ' Builds the same name that backup creates, so restore finds only a copy made by this
            ' form's backup.
            Dim backupFileName As String = "backup_" & Path.GetFileName(xmlFilePath)
            Dim backupPath As String = Path.Combine(desktopPath, backupFileName)

            If File.Exists(backupPath) Then
                File.Copy(backupPath, xmlFilePath, True)
                ' Reloads the document from disk before rebuilding, so the rows match the restored
                ' file; any unsaved pin edits are lost.
                xmlDoc.Load(xmlFilePath)
                ParseXmlAndCreateControls()

                ' Update scroll area size
                scrollPanel.AutoScrollMinSize = New Size(0, (inputConfigs.Count * 60) + 140)

                MessageBox.Show("XML restored successfully from: " & backupPath)
            Else
                MessageBox.Show("No backup file found on desktop.")
            End If
        Catch ex As Exception
            MessageBox.Show("Error restoring XML: " & ex.Message)
        End Try
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As EventArgs)
        ' The check is an exact, case-sensitive string comparison, and a mismatch returns before
        ' the document is touched.
        If passwordTextBox.Text <> CORRECT_PASSWORD Then
            MessageBox.Show("Incorrect password. Please try again.")
            Return
        End If

        Try
            ' Looks up each pin element again by index, and changes only the in-memory document
            ' until Save runs.
            For Each config In inputConfigs
                Dim pinNode = xmlDoc.SelectSingleNode($"//Input{config.Index}Pin")
                ' Pin text that is not a whole number leaves the old value in place, with no message.
                If pinNode IsNot Nothing AndAlso Integer.TryParse(config.PinTextBox.Text, Nothing) Then
                    pinNode.InnerText = config.PinTextBox.Text
                End If
            Next

            ' If saving throws, the in-memory document still holds the new pin values, so a later
            ' successful save writes them too.
            xmlDoc.Save(xmlFilePath)
            MessageBox.Show("Changes saved successfully!")
        Catch ex As Exception
            MessageBox.Show("Error saving XML: " & ex.Message)
        End Try
    End Sub
End Class
