' Shows a build-up catalogue window that works in one of four modes set through the dialog
' property. In the get modes it hands the chosen build-up or layer back through data, and in
' saveBuildup mode it takes a build-up from data and stores it in the user library. On load it
' collects library files from the program search paths and the user folder into Application.myLib
' and reads them. The two combo boxes choose the current build-up, whose layers fill the grid, and
' the buttons edit that list. Each edit adds a hash code to p_dataRowsEdited, and the closing
' handler uses that set to decide whether to offer saving.
Imports System.ComponentModel
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow

    ''' <summary>
    ''' Prefixed with a dot when loading, so files are searched with the pattern "*.wmlib".
    ''' </summary>
    Private Const LIBFILE_EXTENSION As String = "wmlib"
    ''' <summary>
    ''' Looked for as a subfolder of each program search path, next to that path's own library
    ''' files.
    ''' </summary>
    Private Const LIBFILE_SUBDIR As String = "Bauteile"
    ''' <summary>
    ''' Used as "MeineBauteilbibliothek.wmlib" in the user folder when no user library file is found
    ''' there.
    ''' </summary>
    Private Const LIBFILE_NAME_OF_USERFILE As String = "MeineBauteilbibliothek"

    ''' <summary>
    ''' Carries input and output. In saveBuildup mode it is passed to fromData, and a successful get
    ''' command replaces it with the getArray result.
    ''' </summary>
    Private p_data As Object
    Private p_CurrentBuildUp As buildup
    ''' <summary>
    ''' Starts True and is set to False only when a get command produces data, so a caller can tell
    ''' whether the window was closed without a choice.
    ''' </summary>
    Private p_cancel As Boolean = True

    ''' <summary>
    ''' Holds hash codes of edited layers and renamed build-ups. Being a set, editing the same
    ''' object twice counts once in the closing prompt.
    ''' </summary>
    Private p_dataRowsEdited As New HashSet(Of Integer)

    Enum Dialogs
        getLayer = 0
        getBuildup = 1
        saveLayer = 2
        saveBuildup = 3
    End Enum
    Private p_dialog As Dialogs

    Public ReadOnly Property cancel As Boolean
        Get
            Return p_cancel
        End Get
    End Property

    Public Property dialog As Dialogs
        Get
            Return p_dialog
        End Get
        Set(value As Dialogs)
            p_dialog = value
        End Set
    End Property

    Private p_SaveBuildUpName As String
    Public Property SaveBuildUpName() As String
        Get
            Return p_SaveBuildUpName
        End Get
        Set(value As String)
            p_SaveBuildUpName = value
        End Set
    End Property

    Private p_backgroundWorker As System.ComponentModel.BackgroundWorker

    Public Sub New()
        MyBase.New()
        Try
            InitializeComponent()
            ' getBuildup is the default when the caller sets no mode.
            dialog = Dialogs.getBuildup

            ' Liste der schichtarten dem Eintrag-Typ zuordnen
            Dim types = System.Enum.GetValues(GetType(layer.LayerTypes))
            ' Column 9 of the grid must be a DataGridComboBoxColumn. Otherwise TryCast gives
            ' Nothing, the assignment throws, and the Catch shows the message instead.
            TryCast(dgLayer.Columns(9), DataGridComboBoxColumn).ItemsSource = types

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.AbortRetryIgnore, "Fehler bei der Anzeige des Bauteilkatalogs")
        End Try
    End Sub

    Public Property data As Object
        Get
            Return p_data
        End Get
        Set(value As Object)
            p_data = value
        End Set
    End Property

    ''' <summary>
    ''' Order matters here: the mode-dependent captions come first, then the library is built and
    ''' read, the save is applied if in saveBuildup mode, and only then are the combo boxes filled.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Titeltext und Kopplung zu db anpassen
        Select Case dialog
            Case Dialogs.getBuildup
                btn_command.Content = "Gesamten Bauteil übernehmen"
                cbx_buildups.SelectedIndex = 0 ' erster Eintrag wird angezeigt
                cbx_library.Visibility = Visibility.Hidden ' Liste hat nur Eintrag für Bauteile
            Case Dialogs.getLayer
                btn_command.Content = "Einzelne Schicht übernehmen"
                cbx_library.SelectedIndex = 0 ' erster Eintrag wird angezeigt
                cbx_library.Visibility = Visibility.Visible
            Case Dialogs.saveBuildup
                btn_command.Content = "Bauteil speichern"
                cbx_library.Visibility = Visibility.Hidden
            ' saveLayer gets no caption or visibility changes here.
            Case Else
        End Select

        ' check ressources
        Dim libraryViewSource As System.Windows.Data.CollectionViewSource = CType(Me.FindResource("LibraryViewSource"), System.Windows.Data.CollectionViewSource)

        ' Globale Bibliothek laden
        Application.myLib = New library()
        With Application.myLib

            Dim libraryPath As String
            Dim libraryFile As String
            Const libraryExtension As String = "." + LIBFILE_EXTENSION

            ' Programm-Suchpfade
            For Each libraryFolder As String In ObdeZo.Basics.Paths.ProgramSearchPaths()
                If IO.Directory.Exists(libraryFolder) = True Then
                    ' Files in each program search path are added first, then those in its
                    ' subfolder, so all program libraries come before the user library.
                    For Each libraryFile In IO.Directory.GetFiles(libraryFolder, "*" + libraryExtension)
                        .addFileName(libraryFile, False)
                    Next
                End If
                ' search Bauteilsubfolder
                libraryFolder = System.IO.Path.Combine(libraryFolder, LIBFILE_SUBDIR)
                If IO.Directory.Exists(libraryFolder) = True Then
                    For Each libraryFile In IO.Directory.GetFiles(libraryFolder, "*" + libraryExtension)
                        .addFileName(libraryFile, False)
                    Next
                End If
            Next

            ' Pfad für Benutzerbibliothek
            Dim userLibraryFound As Boolean = False
            libraryPath = ObdeZo.Basics.Paths.AlveNoDirectory
            ' If the user folder does not exist, libraryPath falls back to a path built from the
            ' temp folder, where the default user file name is used.
            If IO.Directory.Exists(libraryPath) Then
                For Each libraryFile In IO.Directory.GetFiles(libraryPath, "*" + libraryExtension)
                    ' The flag is passed as True only for the first file found in the user folder.
                    ' Every later file gets False.
                    .addFileName(libraryFile, Not userLibraryFound)
                    userLibraryFound = True
                Next
            Else
                libraryPath = ObdeZo.Basics.Paths.createPath(System.IO.Path.GetTempPath)
            End If
            ' Dateinamen für Benutzerbibliothek setzen, falls noch nicht vorhanden (erste Ausführung)
            If userLibraryFound = False Then
                .addFileName(System.IO.Path.Combine(libraryPath, LIBFILE_NAME_OF_USERFILE + libraryExtension), True)
            End If
            ' Called once, after every file name has been added.
            .readFiles()

            ' Status anzeigen
            DisplayStatus("Bibliotheken geladen", 3000)
        End With


        ' Only filled and stored in saveBuildup mode. In other modes it stays unused.
        Dim db As New buildup
        ' Falls Bauteil übergeben wurde, Bauteil speichern
        Select Case dialog
            Case Dialogs.saveBuildup
                ' Objektdaten laden
                db.name = SaveBuildUpName
                db.type = buildup.buildupTypes.buildup
                db.userDefined = True
                db.fromData(p_data)

                ' Runs backwards so that RemoveAt(i) shifts only entries already checked. With 5
                ' entries and a match at 2, indices 1 and 0 are still visited correctly.
                For i As Int32 = Application.myLib.buildups.Count - 1 To 0 Step -1
                    Dim buildup As buildup = Application.myLib.buildups.ElementAt(i)
                    If String.Compare(buildup.name, SaveBuildUpName, True) = 0 Then
                        ' Defaults to No, so a same-named entry that is not user defined is never
                        ' removed and always leads to a renamed save.
                        Dim result As MsgBoxResult = MsgBoxResult.No
                        ' Anfrage an Benutzer, ob (benutzerdefinierter) Bauteil gelöscht werden soll
                        If buildup.userDefined Then
                            result = MsgBox(String.Format("Ein Benutzerdefinierter Bauteil mit dem Namen '{0}' existiert bereits." + vbCrLf +
                                                          "Soll dieser überschrieben werden?", SaveBuildUpName),
                                        vbYesNo + vbQuestion,
                                        "Bauteil ")
                        End If
                        If result = MsgBoxResult.Yes Then
                            ' The stored entry is removed only on Yes; otherwise the new one gets a free name.
                            Application.myLib.buildups.RemoveAt(i)
                        Else
                            ' Suche eindeutigen Namen
                            Dim j As Int64 = 1
                            Dim name As String
                            Dim taken As Boolean
                            Do
                                ' Builds two-digit suffixes: for "Wand", it tries "Wand_01", then
                                ' "Wand_02" if that is taken. From j = 100 on, the suffix has
                                ' three digits.
                                name = SaveBuildUpName + "_" + String.Format("{0:00}", j)
                                taken = False
                                ' Compared without regard to case, like the first name check, so
                                ' "wand_01" also counts as taken.
                                For Each element As buildup In Application.myLib.buildups
                                    If String.Compare(element.name, name, True) = 0 Then
                                        taken = True ' Bauteil bereits vorhanden, suche neuen Namen
                                        Exit For
                                    End If
                                Next
                                If taken Then
                                    j = j + 1
                                End If
                            Loop While taken = True

                            MsgBox(String.Format("Ein Bauteil mit dem Namen '{0}' existiert bereits in der Bibliothek." + vbCrLf +
                                                 "Der Name wurde auf '{1}' angepasst.",
                                                 SaveBuildUpName,
                                                 name),
                                   MsgBoxStyle.Information,
                                   "Bautel vorhanden")
                            ' The adjusted name replaces SaveBuildUpName, so the remaining loop
                            ' iterations compare against the new name.
                            SaveBuildUpName = name
                            db.name = SaveBuildUpName
                            DisplayStatus(String.Format("Bauteil in Bibliothek gespeichert ({0})", Application.myLib.userFile), 3000)
                        End If
                    End If
                Next
                ' Added and written once, after all name conflicts are settled.
                Application.myLib.buildups.Add(db)
                Application.myLib.writeToFile()
        End Select

        ' Bauteilliste vorbereiten
        ' Bauteile filtern und in CBX anzeigen
        cbx_buildups.ItemsSource = Application.myLib.buildups.Where(Function(x) x.type = buildup.buildupTypes.buildup)
        cbx_library.ItemsSource = Application.myLib.buildups.Where(Function(x) x.type = buildup.buildupTypes.library)

        Select Case dialog
            Case Dialogs.saveBuildup
                ' Selecting the new entry raises SelectionChanged, which loads its layers into the
                ' grid.
                cbx_buildups.SelectedItem = db
        End Select
    End Sub

    Private Sub btn_up_Click(sender As Object, e As RoutedEventArgs) Handles btn_up.Click
        ' Relies on a current build-up chosen through one of the combo boxes.
        Dim db As buildup = p_CurrentBuildUp
        Dim index As Integer = dgLayer.SelectedIndex
        ' move returns the index where the layer ended up, and that index is selected again after
        ' the grid is rebound.
        Dim newIndex As Integer = db.move(index, index - 1)

        With dgLayer
            ' Clearing and resetting ItemsSource makes the grid read the changed layer list again.
            .ItemsSource = Nothing
            .ItemsSource = db.layers
            .SelectedIndex = newIndex
        End With

        DisplayStatus("Baustoff nach oben verschoben", 3000)

    End Sub


    Private Sub btn_down_Click(sender As Object, e As RoutedEventArgs) Handles btn_down.Click
        Dim db As buildup = p_CurrentBuildUp
        Dim index As Integer = dgLayer.SelectedIndex
        Dim newIndex As Integer = db.move(index, index + 1)

        With dgLayer
            .ItemsSource = Nothing
            .ItemsSource = db.layers
            .SelectedIndex = newIndex
        End With

        DisplayStatus("Baustoff nach unten verschoben", 3000)

    End Sub

    Private Sub dgLayer_RowEditEnding(sender As Object, e As DataGridRowEditEndingEventArgs)
        ' with following 4 lines, eventhandling is suppressed to avoid recalling after the undocumented refresh command
        Dim dg As DataGrid = CType(sender, DataGrid)
        RemoveHandler dg.RowEditEnding, AddressOf dgLayer_RowEditEnding

        ' The selected row's object is recorded before committing, so the closing prompt counts
        ' it.
        p_dataRowsEdited.Add(dgLayer.SelectedItem.GetHashCode)
        dgLayer.CommitEdit()
        sender.Items.Refresh()

        AddHandler dg.RowEditEnding, AddressOf dgLayer_RowEditEnding

    End Sub

    Private Sub cbx_buildups_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbx_buildups.SelectionChanged
        If sender IsNot Nothing Then
            Dim db As buildup = sender.SelectedValue
            ' Selection can be empty, for example while ItemsSource is cleared, so only a real
            ' build-up replaces the current one.
            If db IsNot Nothing Then
                p_CurrentBuildUp = db
                dgLayer.ItemsSource = db.layers
                dgLayer.DisplayMemberPath = "selecteditem.layers"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as the build-up combo, but for the entries of type library that are shown in getLayer
    ''' mode.
    ''' </summary>
    Private Sub cbx_library_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbx_library.SelectionChanged
        Dim db As buildup = sender.SelectedValue
        p_CurrentBuildUp = db
        dgLayer.ItemsSource = db.layers
        dgLayer.DisplayMemberPath = "selecteditem.layers"
    End Sub

    Private Sub btn_command_Click(sender As Object, e As RoutedEventArgs) Handles btn_command.Click
        Dim l As layer
        Dim db As buildup
        Select Case dialog
            Case Dialogs.getBuildup
                ' With no build-up or layer chosen, the call on Nothing throws
                ' NullReferenceException. That is caught to ask for a selection and keep the
                ' window open with p_cancel unchanged.
                Try
                    db = p_CurrentBuildUp
                    p_data = db.getArray
                    p_cancel = False
                    Me.Close()
                Catch ex As NullReferenceException
                    MsgBox("Bitte wählen Sie einen Bauteil aus und wiederholen den Befehl.", MsgBoxStyle.Critical, "Bauteilschicht auswählen")
                End Try
            Case Dialogs.getLayer
                l = dgLayer.SelectedItem
                Try
                    p_data = l.getArray
                    p_cancel = False
                    Me.Close()
                Catch ex As NullReferenceException
                    MsgBox("Bitte wählen Sie eine Schicht aus und wiederholen den Befehl.", MsgBoxStyle.Critical, "Bauteilschicht auswählen")
                End Try
            Case Dialogs.saveBuildup
                ' After this save, the window closes, and the closing handler still asks again
                ' because the mode is saveBuildup.
                save()
                Me.Close()
            Case Dialogs.saveLayer
                MsgBox("falscher Befehl")
        End Select
    End Sub

    Private Sub btn_add_Click(sender As Object, e As RoutedEventArgs) Handles btn_add.Click
        Dim db As buildup = p_CurrentBuildUp
        Dim index As Integer = dgLayer.SelectedIndex
        ' The new layer is inserted at the selected row. db.layers(index) is then the entry at
        ' that position, and it is recorded as edited.
        db.insert(index, Nothing)
        DataChanged(db.layers(index))

        With dgLayer
            .ItemsSource = Nothing
            .ItemsSource = db.layers
            .SelectedIndex = index
        End With

        DisplayStatus("Baustoff hinzugefügt", 3000)
    End Sub

    Private Sub DataChanged(l As layer)
        ' Shares the edit set with the grid and rename handlers. The object's hash code is the
        ' key.
        p_dataRowsEdited.Add(l.GetHashCode)
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Asks whenever something was edited or the window is in saveBuildup mode. For example, 2
        ' recorded entries give the "Zwei" text, and 5 give the general one.
        If p_dataRowsEdited.Count > 0 Or dialog = Dialogs.saveBuildup Then
            Dim q As String
            Select Case p_dataRowsEdited.Count
                Case 1
                    q = "Eine Datenzeile wurde geändert oder hinzugefügt."
                Case 2
                    q = "Zwei Datenzeilen wurden geändert oder hinzugefügt."
                Case 3
                    q = "Drei Datenzeilen wurden geändert oder hinzugefügt."
                Case Else
                    q = "Einige Datenzeilen wurden geändert oder hinzugefügt."
            End Select
            Select Case MsgBox(q + vbCrLf + "Änderungen Speichern?",
                               MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question,
                               "Daten Speichern?")
                ' Cancel keeps the window open; Yes and No let it close.
                Case MsgBoxResult.Cancel
                    e.Cancel = True
                Case MsgBoxResult.Yes
                    save()
                    DisplayStatus("Änderungen gespeichert", 3000)
                Case MsgBoxResult.No
                    e.Cancel = False
                ' Any other result leaves e.Cancel as it is.
                Case Else
            End Select
        End If
    End Sub

    Private Function save() As Boolean
        Try
            ' writeToFile returns the name of the written file, which is shown to the user.
            Dim fn As String = Application.myLib.writeToFile
            MsgBox(String.Format("Daten wurden in der Datei " + vbCrLf +
                                  "'{0}'" + vbCrLf +
                                  "abgelegt.",
                                 fn),
                    MsgBoxStyle.OkCancel + MsgBoxStyle.Information,
                    "Daten abgelegt.")
            Return True
        Catch ex As Exception
            ' Any failure shows the message plus the inner exception and returns False instead of
            ' throwing.
            MsgBox(ex.Message + vbCrLf + If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), MsgBoxStyle.Critical, "Fehler")
            Return False
        End Try
    End Function

    Private Sub btn_delete_Click(sender As Object, e As RoutedEventArgs) Handles btn_delete.Click
        Dim db As buildup = p_CurrentBuildUp
        ' Removes the selected grid item from the current build-up, then rebinds the grid.
        db.remove(dgLayer.SelectedItem)

        With dgLayer
            .ItemsSource = Nothing
            .ItemsSource = db.layers
        End With
    End Sub

    Private Sub btn_deleteBuildup_Click(sender As Object, e As RoutedEventArgs) Handles btn_deleteBuildup.Click
        Dim db As buildup = p_CurrentBuildUp
        Application.myLib.buildups.Remove(db)

        ' Read after removing the entry from the collection but before the combo box is rebound,
        ' so it is still the old position. Index 3 selects 2 afterwards, and index 0 selects 0.
        Dim index As Int64 = cbx_buildups.SelectedIndex

        With cbx_buildups
            .ItemsSource = Nothing
            .ItemsSource = Application.myLib.buildups.Where(Function(x) x.type = buildup.buildupTypes.buildup)
        End With
        If index = 0 Then
            index = 1
        End If
        cbx_buildups.SelectedIndex = index - 1
    End Sub

    Private Sub bgWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        TB_Status.Text = ""
    End Sub

    Private Sub bgWorker_DoWork(sender As Object, e As DoWorkEventArgs)
        ' Sleeps for the given number of milliseconds off the UI thread. The completion handler
        ' then clears the status text.
        System.Threading.Thread.Sleep(e.Argument)
    End Sub

    ''' <summary>
    ''' Shows text and starts the worker with durationMS, so the text is cleared after that delay.
    ''' Any exception from RunWorkerAsync is ignored, so the text then stays until a running worker
    ''' completes.
    ''' </summary>
    Public Sub DisplayStatus(text As String, Optional durationMS As Integer = 3000)
        TB_Status.Text = text
        p_backgroundWorker = FindResource("backgroundWorker")
        With p_backgroundWorker
            If .IsBusy Then .Dispose()
            Try
                .RunWorkerAsync(durationMS)
            Catch ex As Exception

            End Try
        End With
    End Sub
    Private Sub BTN_Info_Click(sender As Object, e As RoutedEventArgs)
        Dim library As library = Application.myLib
        ' Lists every program library file on its own line, followed by the user library file
        ' name.
        MsgBox("Programmbibliotheken:" + vbCrLf +
               Join(library.applicationFiles.ToArray, vbCrLf) + vbCrLf + vbCrLf +
               "Benutzerbibliothek:" + vbCrLf +
               library.userFile,
               MsgBoxStyle.Information,
               "Bibliotheksinformation")
    End Sub

    Private Sub cbx_buildups_TextChange(sender As Object, e As RoutedEventArgs)
        Dim db As buildup = p_CurrentBuildUp
        ' Only user-defined build-ups can be renamed. For others, the typed text does not change
        ' the name.
        If db.userDefined Then
            If db.name <> sender.text Then
                db.name = sender.text
                ' Saved before rebinding so that the same position can be selected again
                ' afterwards.
                Dim index As Int64 = cbx_buildups.SelectedIndex
                With cbx_buildups
                    .ItemsSource = Nothing
                    .ItemsSource = Application.myLib.buildups.Where(Function(x) x.type = buildup.buildupTypes.buildup)
                End With
                ' The selection stays at the same position.
                cbx_buildups.SelectedIndex = index
                ' The rename is recorded through the build-up's hash code, so the closing prompt
                ' counts it.
                p_dataRowsEdited.Add(db.GetHashCode)
            End If
        End If
    End Sub


End Class
