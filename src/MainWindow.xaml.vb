' Code-behind for a window that edits the strings stored in a binary file. It parses the file into
' header parts, an offset table and a block of NUL-terminated UTF-8 strings, shows one grid row
' per string, and writes the file back with a rebuilt block and new offsets. GetString fills the
' fields ByteA, ByteB, Byte0, ByteC, ByteList and IDN, and SaveFileSub later reassembles them, so
' a save depends on an earlier successful open. Other-source and reference files are split at the
' same offset IDN and shown as extra columns. Rows can be exported to and imported from numbered
' text blocks, searched, reset or filled by a web translation request, with IsSave blocking
' overlapping saves.
Option Explicit On
Option Compare Binary
Option Infer Off
Imports System.IO
Imports System.Text
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Collections
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Net.WebRequestMethods
Imports System.Net
Imports Microsoft.Win32
''' <summary>
''' MainWindow.xaml 的交互逻辑
''' </summary>
Partial Public Class MainWindow

    ''' <summary>
    ''' 文件路径 / File Path
    ''' </summary>
    Private Path As String = ""

    ''' <summary>
    ''' 内码表 / Byte List
    ''' </summary>
    Private ByteList As New Dictionary(Of Byte(), Integer)

    ''' <summary>
    ''' 前8位信息 / 8 Byte information
    ''' </summary>
    Private ByteA As Byte()

    ''' <summary>
    ''' 后续需要插入的信息 / Follow-up information
    ''' </summary>
    Private ByteB As Byte()

    ''' <summary>
    ''' 文本前清零时遇到的信息 / Zero Information
    ''' </summary>
    Private ByteC As Byte()

    ''' <summary>
    ''' Byte转换无用信息 / Byte converted
    ''' </summary>
    Private Byte0 As Byte()

    ''' <summary>
    ''' 是否正在存储 / Is Save
    ''' </summary>
    Private IsSave As Boolean = False
    ''' <summary>
    ''' Byte offset where the string block starts, as left by the last GetString call. OpenFile
    ''' skips this many bytes of every text file it splits, and SaveFileSub adds it to the block
    ''' length to form the header's size field.
    ''' </summary>
    Private IDN As Integer = 0

    ''' <summary>
    ''' 打开文件 / Open File
    ''' </summary>
    Private Sub OpenFile(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Before the grid is replaced, any row whose current text Str3 differs ordinally from its
        ' baseline StrX counts as unsaved. Yes saves and abandons the open if saving fails or
        ' another save is running, Cancel abandons it, and No discards the edits.
        Try
            If Lng.HasItems = True Then
                Dim IsEdit As Boolean = False
                For Each LL As LngLine In Lng.Items.SourceCollection
                    If Not String.CompareOrdinal(LL.Str3, LL.StrX) = 0 Then
                        IsEdit = True
                        Exit For
                    End If
                Next
                If IsEdit = True Then
                    Select Case MessageBox.Show("是否保存文件？", "是否保存", MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Cancel)
                        Case MessageBoxResult.Yes
                            If Not IsSave Then
                                If SaveFileSub() = False Then Exit Sub
                            Else
                                MessageBox.Show("由于另一存储进程正在进行中，因此暂时无法执行保存操作，请稍后再试。", "保存文件终止", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                                Exit Sub
                            End If
                        Case MessageBoxResult.Cancel
                            Exit Sub
                    End Select
                End If
            End If
            ' The window stays disabled while the dialogs run and the files load; each exit below
            ' this point and the error handler turn it back on.
            Me.IsEnabled = False
            Dim FileLoad As String = ""
            Dim FileLoadA As String = ""
            Dim FileLoadB As String = ""
            Dim AL As String()
            Dim BL As String()

            ' One dialog object is reused for up to four prompts in a fixed order: source,
            ' optional other source, optional reference, and finally the file to edit, which
            ' becomes Path.
            Dim OFD As OpenFileDialog = New OpenFileDialog
            With OFD
                .CheckFileExists = True
                .CheckPathExists = True
                .Multiselect = False
                .ValidateNames = True
                .ReadOnlyChecked = False
                .ShowReadOnly = False
                .DereferenceLinks = True
                .Filter = "纯文本文件|*.lng;*.txt;*.ini|全部文件|*.*"
                .FilterIndex = 1
                .AddExtension = True
                .DefaultExt = ".lng"
                .Title = "选择要打开的原文"
                If .ShowDialog = True Then FileLoad = .FileName
                ' If the first prompt was cancelled, the other-source choice takes the place of
                ' the main source instead of becoming FileLoadA.
                If selOpen1.IsChecked = True Then
                    .Title = "选择要打开的其它原文"
                    If .ShowDialog = True Then
                        If FileLoad.Length = 0 Then
                            FileLoad = .FileName
                        Else
                            FileLoadA = .FileName
                        End If
                    End If
                Else
                    CopyA.Visibility = Visibility.Collapsed
                    TrA.Visibility = Visibility.Collapsed
                    TrB.Visibility = Visibility.Collapsed
                    ColA.Visibility = Visibility.Collapsed
                    AL = Nothing
                End If
                If selOpen2.IsChecked = True Then
                    .Title = "选择要打开的参考译文"
                    If .ShowDialog = True Then
                        FileLoadB = .FileName
                    End If
                Else
                    CopyB.Visibility = Visibility.Collapsed
                    ColB.Visibility = Visibility.Collapsed
                    BL = Nothing
                End If
                .Title = "选择要打开的译文"
                Dim ByteDic As Dictionary(Of Integer, String)
                ' The chosen file is parsed at once. GetString returns whatever it gathered before
                ' any error, so only a result with no strings is treated as unreadable.
                If .ShowDialog = True Then
                    Path = .FileName
                    ByteDic = GetString(My.Computer.FileSystem.ReadAllBytes(Path))
                    If ByteDic.Count = 0 Then
                        Me.IsEnabled = True
                        MessageBox.Show("无法正确识别指定的文件！", "打开文件失败", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                        Exit Sub
                    End If
                ElseIf FileLoad.Length > 0 Then
                    If MessageBox.Show("您没有选择任何疑问文件，是否立即在与原文相同的文件夹中新建一个译文文件？", "是否新建", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        Dim SFD As New SaveFileDialog With _
                    {.Title = "选择要保存的文件位置和文件名", _
                     .CheckFileExists = False, _
                     .CheckPathExists = True, _
                     .ValidateNames = True, _
                     .RestoreDirectory = True, _
                     .DereferenceLinks = True, _
                     .Filter = "纯文本文件|*.lng|全部文件|*.*", _
                     .FilterIndex = 1, _
                     .DefaultExt = ".lng", _
                     .AddExtension = True, _
                     .OverwritePrompt = True, _
                     .CreatePrompt = True}
                        If SFD.ShowDialog = True Then
                            ' Overwriting is allowed here because the save dialog has already
                            ' asked for confirmation.
                            My.Computer.FileSystem.CopyFile(FileLoad, SFD.FileName, True)
                            Path = SFD.FileName
                            ByteDic = GetString(My.Computer.FileSystem.ReadAllBytes(Path))
                            If ByteDic.Count = 0 Then
                                Me.IsEnabled = True
                                MessageBox.Show("无法正确识别指定的文件！", "打开文件失败", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                                Exit Sub
                            End If
                        ElseIf FileLoad.Length > 0 Then
                            ' Clearing FileLoad makes the load step below treat this file as the
                            ' only text, so the grid shows a single content column instead of
                            ' source plus translation.
                            Path = FileLoad
                            FileLoad = ""
                            ByteDic = GetString(My.Computer.FileSystem.ReadAllBytes(Path))
                            If ByteDic.Count = 0 Then
                                Me.IsEnabled = True
                                MessageBox.Show("无法正确识别指定的文件！", "打开文件失败", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                                Exit Sub
                            End If
                        Else
                            Me.IsEnabled = True
                            Exit Sub
                        End If
                    Else
                        If FileLoad.Length > 0 Then
                            Path = FileLoad
                            FileLoad = ""
                            ByteDic = GetString(My.Computer.FileSystem.ReadAllBytes(Path))
                            If ByteDic.Count = 0 Then
                                Me.IsEnabled = True
                                MessageBox.Show("无法正确识别指定的文件！", "打开文件失败", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                                Exit Sub
                            End If
                        Else
                            Me.IsEnabled = True
                            Exit Sub
                        End If
                    End If
                Else
                    If FileLoad.Length > 0 Then
                        Path = FileLoad
                        FileLoad = ""
                        ByteDic = GetString(My.Computer.FileSystem.ReadAllBytes(Path))
                        If ByteDic.Count = 0 Then
                            Me.IsEnabled = True
                            MessageBox.Show("无法正确识别指定的文件！", "打开文件失败", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                            Exit Sub
                        End If
                    Else
                        Me.IsEnabled = True
                        Exit Sub
                    End If
                End If

                Dim LngD As LngData = New LngData()
                Dim LID As Integer = 0
                Dim TL As String()
                ' TL holds the text shown beside each row: the source when one is open, otherwise
                ' the edited file itself. Each file is decoded from offset IDN of the last parsed
                ' file, CRLF becomes the two-character marker "||" used throughout the grid, and
                ' the text is split on NUL. Element i therefore lines up with the i-th entry of
                ' ByteDic; for example, "Hi",NUL,NUL,"Yo",NUL splits into "Hi", "", "Yo", "".
                If FileLoad.Length > 0 AndAlso My.Computer.FileSystem.FileExists(FileLoad) Then
                    ColTxt.Header = "译文"
                    Col1.Visibility = Visibility.Visible
                    TL = Encoding.UTF8.GetString(My.Computer.FileSystem.ReadAllBytes(FileLoad).Skip(IDN).ToArray()).Replace(vbCrLf, "||").Split(New String() {vbNullChar}, StringSplitOptions.None)
                Else
                    ColTxt.Header = "内容"
                    Col1.Visibility = Visibility.Collapsed
                    If Path.Length > 0 AndAlso My.Computer.FileSystem.FileExists(Path) Then
                        TL = Encoding.UTF8.GetString(My.Computer.FileSystem.ReadAllBytes(Path).Skip(IDN).ToArray()).Replace(vbCrLf, "||").Split(New String() {vbNullChar}, StringSplitOptions.None)
                    Else
                        Me.IsEnabled = True
                        MessageBox.Show("找不到指定的文件！", "打开文件失败", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                        Exit Sub
                    End If
                End If

                ' The other-source and reference files go through the same split, and their
                ' columns and copy commands are shown only when the file exists.
                If FileLoadA.Length > 0 AndAlso My.Computer.FileSystem.FileExists(FileLoadA) Then
                    CopyA.Visibility = Visibility.Visible
                    TrA.Visibility = Visibility.Visible
                    TrB.Visibility = Visibility.Visible
                    ColA.Visibility = Visibility.Visible
                    AL = Encoding.UTF8.GetString(My.Computer.FileSystem.ReadAllBytes(FileLoadA).Skip(IDN).ToArray()).Replace(vbCrLf, "||").Split(New String() {vbNullChar}, StringSplitOptions.None)
                Else
                    CopyA.Visibility = Visibility.Collapsed
                    TrA.Visibility = Visibility.Collapsed
                    TrB.Visibility = Visibility.Collapsed
                    ColA.Visibility = Visibility.Collapsed
                    AL = Nothing
                End If

                If FileLoadB.Length > 0 AndAlso My.Computer.FileSystem.FileExists(FileLoadB) Then
                    CopyB.Visibility = Visibility.Visible
                    ColB.Visibility = Visibility.Visible
                    BL = Encoding.UTF8.GetString(My.Computer.FileSystem.ReadAllBytes(FileLoadB).Skip(IDN).ToArray()).Replace(vbCrLf, "||").Split(New String() {vbNullChar}, StringSplitOptions.None)
                Else
                    CopyB.Visibility = Visibility.Collapsed
                    ColB.Visibility = Visibility.Collapsed
                    BL = Nothing
                End If
                ' Four branches choose which of AL and BL are passed to AddRow, with Nothing
                ' standing in for a list that is not in use. LID walks ByteDic in enumeration
                ' order and indexes the text arrays in parallel, and LID + 1 gives a 1-based row
                ' number.
                If selOpen1.IsChecked = False OrElse FileLoadA.Length = 0 Then
                    If (selOpen2.IsChecked = True AndAlso FileLoadB.Length > 0) Then
                        For Each LID0 As KeyValuePair(Of Integer, String) In ByteDic
                            LngD.AddRow(LID + 1, LID0.Key, TL(LID).Length, BL(LID), TL(LID), Nothing, LID0.Value.Replace(vbCrLf, "||"))
                            LID = LID + 1
                        Next
                    Else
                        For Each LID0 As KeyValuePair(Of Integer, String) In ByteDic
                            LngD.AddRow(LID + 1, LID0.Key, TL(LID).Length, Nothing, TL(LID), Nothing, LID0.Value.Replace(vbCrLf, "||"))
                            LID = LID + 1
                        Next
                    End If
                Else
                    If (selOpen2.IsChecked = True AndAlso FileLoadB.Length > 0) Then
                        For Each LID0 As KeyValuePair(Of Integer, String) In ByteDic
                            LngD.AddRow(LID + 1, LID0.Key, TL(LID).Length, BL(LID), TL(LID), AL(LID), LID0.Value.Replace(vbCrLf, "||"))
                            LID = LID + 1
                        Next
                    Else
                        For Each LID0 As KeyValuePair(Of Integer, String) In ByteDic
                            LngD.AddRow(LID + 1, LID0.Key, TL(LID).Length, Nothing, TL(LID), AL(LID), LID0.Value.Replace(vbCrLf, "||"))
                            LID = LID + 1
                        Next
                    End If
                End If

                ' The new LngData becomes the window's DataContext, and Refresh makes the list
                ' redraw its rows.
                Me.DataContext = LngD
                FilePath.ToolTip = Path
                Lng.Items.Refresh()
                ' A copy of the opened file is written next to it with _bak before the extension,
                ' overwriting any earlier backup, and the error message below points users to it.
                ' System.IO.Path is written out in full because the field Path hides it inside
                ' this class.
                My.Computer.FileSystem.CopyFile(Path, My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.GetFileInfo(Path).DirectoryName, System.IO.Path.GetFileNameWithoutExtension(Path) & "_bak" & My.Computer.FileSystem.GetFileInfo(Path).Extension), True)
                ' SaveFileSub shows ColC when an offset is missing, so a fresh load clears that
                ' state.
                ColC.Visibility = Visibility.Collapsed
                Me.IsEnabled = True
            End With
        Catch ex As Exception
            Me.IsEnabled = True
            MessageBox.Show("无法打开指定的文件！请尝试使用备份文件恢复（备份文件名为原文件名加 _bak 后缀）。" & vbCrLf & vbCrLf & ex.Message, "打开文件失败", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
        End Try
    End Sub

    ''' <summary>
    ''' 字节流转字符串
    ''' </summary>
    ''' <param name="Byte1">字节流</param>
    Public Function GetString(ByVal Byte1 As Byte()) As Dictionary(Of Integer, String)
        ' Splits the file bytes into the parts SaveFileSub needs and returns the strings keyed by
        ' their byte offset within the string block. The shared fields are overwritten as far as
        ' parsing gets. Any exception ends parsing silently and returns the partly filled
        ' dictionary.
        Dim StrDic As New Dictionary(Of Integer, String)
        Try
            ' The first four bytes are kept as they are. Bytes 4 to 7 are not kept, because
            ' SaveFileSub writes a new size value in their place.
            ByteA = Byte1.Take(4).ToArray()
            IDN = 0
            Dim BX As New List(Of Byte)
            ' First scan: bytes from index 8 onward are collected until a four-byte marker ends at
            ' index II. ByteB therefore runs from index 8 through the marker, and IDN points just
            ' past it.
            For II As Integer = IDN To Byte1.Count - 1
                If II > 7 Then BX.Add(Byte1(II))
                If Byte1(II) = 65 AndAlso Byte1(II - 1) = 68 AndAlso Byte1(II - 2) = 73 AndAlso Byte1(II - 3) = 83 Then
                    IDN = II + 1
                    Exit For
                End If
            Next
            ByteB = BX.ToArray()
            BX.Clear()
            ' The eight bytes after the first marker are kept unchanged as Byte0.
            Byte0 = Byte1.Skip(IDN).Take(8).ToArray()
            IDN = IDN + 8
            ' Second scan: it gathers the offset table into ByteC0 and stops on the byte before
            ' the next four-byte marker, which it looks ahead for at II + 1 to II + 4. The marker
            ' itself is left for the next scan.
            For II As Integer = IDN To Byte1.Count - 1
                BX.Add(Byte1(II))
                If Byte1(II + 1) = 83 AndAlso Byte1(II + 2) = 73 AndAlso Byte1(II + 3) = 68 AndAlso Byte1(II + 4) = 66 Then
                    IDN = II + 1
                    Exit For
                End If
            Next
            Dim ByteC0 As Byte() = BX.ToArray()
            BX.Clear()
            ' Third scan: it gathers from that marker to the end of a further four-byte marker
            ' into ByteC. IDN = II + 5 then also skips the four bytes after it, which SaveFileSub
            ' rebuilds as the block length, and so leaves IDN at the first string byte.
            For II As Integer = IDN To Byte1.Count - 1
                BX.Add(Byte1(II))
                If Byte1(II) = 66 AndAlso Byte1(II - 1) = 71 AndAlso Byte1(II - 2) = 78 AndAlso Byte1(II - 3) = 76 Then
                    IDN = II + 5
                    Exit For
                End If
            Next
            ByteC = BX.ToArray()
            BX.Clear()

            Dim Byte2 As Byte() = Byte1.Skip(IDN).ToArray()
            ByteList.Clear()
            ' Each 8-byte table record is a 4-byte key followed by a 4-byte big-endian offset into
            ' the string block. The offset is written as a hex literal string and converted to
            ' Integer when stored; for example, bytes 00 00 01 2C give "&H0000012C", stored as
            ' 300. Each key is a new array, so the dictionary compares keys by reference and no
            ' two records merge.
            For II As Integer = 0 To ByteC0.Length - 1 Step 8
                ByteList.Add(New Byte() {ByteC0(II), ByteC0(II + 1), ByteC0(II + 2), ByteC0(II + 3)}, "&H" & Hex(ByteC0(II + 4)).PadLeft(2, "0") & Hex(ByteC0(II + 5)).PadLeft(2, "0") & Hex(ByteC0(II + 6)).PadLeft(2, "0") & Hex(ByteC0(II + 7)).PadLeft(2, "0"))
            Next
            ' Splits the block on NUL terminators. BNM is the offset of the current byte, BID is
            ' the offset where the current string began, and BL records that the previous byte was
            ' zero, which closes the string when the next byte arrives. Tracing the bytes
            ' "Hi",0,0,"Yo",0 gives {0:"Hi", 3:"", 4:"Yo"}.
            Dim BNM As Integer = 0
            Dim BID As Integer = 0
            Dim BL As Boolean = False
            Dim BX0 As New List(Of Byte)
            Dim Str0 As String = ""
            For Each B As Byte In Byte2
                If BL = True Then
                    ' The trailing zero is dropped before decoding unless it is the only byte. A
                    ' lone zero decodes to a NUL character, and the next line maps that to an
                    ' empty string.
                    If BX0.Count > 1 Then BX0.RemoveAt(BX0.Count - 1)
                    Str0 = Encoding.UTF8.GetString(BX0.ToArray())
                    If Str0 = vbNullChar Then Str0 = ""
                    StrDic.Add(BID, Str0)
                    BX0.Clear()
                    BID = BNM
                    BX0.Add(B)
                Else
                    BX0.Add(B)
                End If
                If B = 0 Then
                    BL = True
                Else
                    BL = False
                End If
                BNM = BNM + 1
            Next
            ' The last string is flushed after the loop because no further byte arrives to trigger
            ' the branch above. An empty block still yields one entry, key 0 with an empty string.
            If BX0.Count > 1 Then BX0.RemoveAt(BX0.Count - 1)
            Str0 = Encoding.UTF8.GetString(BX0.ToArray())
            If Str0 = vbNullChar Then Str0 = ""
            StrDic.Add(BID, Str0)
        Catch
        End Try
        Return StrDic
    End Function

    ''' <summary>
    ''' 可以保存？ / Can Save File?
    ''' </summary>
    Private Sub CanSaveFile(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Try
            ' Saving is offered only when rows exist and no save is already running.
            If IsSave = False AndAlso Lng.HasItems = True Then
                e.CanExecute = True
            Else
                e.CanExecute = False
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 保存文件 / Save File
    ''' </summary>
    Private Sub SaveFile(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' A second save request made while IsSave is set is refused with a message rather than
        ' queued.
        If IsSave = False Then
            SaveFileSub()
        Else
            MessageBox.Show("由于另一存储进程正在进行中，因此暂时无法执行保存操作，请稍后再试。", "保存文件终止", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
        End If
    End Sub

    ''' <summary>
    ''' 保存文件
    ''' </summary>
    Private Function SaveFileSub() As Boolean
        ' IsSave stays raised for the whole rebuild, so the CanExecute handlers disable saving and
        ' editing commands. It is cleared on the missing-offset return and at the end, including
        ' after an exception.
        IsSave = True
        SaveFileSub = False
        Try
            If Lng.HasItems = True Then
                Lng.Items.Refresh()
                Dim StrID As String
                Dim TB As String

                Dim StrBlock As New List(Of Byte)

                Dim StrAd As String = "0"
                Dim StrID0 As New Dictionary(Of Integer, Byte())
                ' Rebuilds the string block from every row's current text in source order. "||"
                ' becomes CRLF, each string gets a NUL terminator even when it is empty, and each
                ' start offset is stored big-endian in LL.Ad and in StrID0 under LL.Num. For
                ' example, a row starting at byte 300 gets "0000012C" and Ad = {00, 00, 01, 2C}.
                For Each LL As LngLine In Lng.Items.SourceCollection
                    StrAd = Hex(StrBlock.Count).PadLeft(8, "0")
                    If Not LL.Str3 Is Nothing AndAlso LL.Str3.Length > 0 Then StrBlock.AddRange(Encoding.UTF8.GetBytes(LL.Str3.Replace("||", vbCrLf)))
                    StrBlock.Add(0)
                    LL.Ad = New Byte() {CByte("&H" & Mid(StrAd, 1, 2)), CByte("&H" & Mid(StrAd, 3, 2)), CByte("&H" & Mid(StrAd, 5, 2)), CByte("&H" & Mid(StrAd, 7, 2))}
                    ' Dictionary.Add throws on a repeated Num, and the handler below then reports
                    ' the save as failed.
                    StrID0.Add(LL.Num, LL.Ad)
                Next
                ' StrID is the block length. TB adds IDN, the size of everything written before
                ' the block, so it equals the length of the whole output when the header parts
                ' keep their parsed sizes.
                StrID = Hex(StrBlock.Count).PadLeft(8, "0")
                TB = Hex(StrBlock.Count + IDN).PadLeft(8, "0")

                ' The header is rebuilt in the order GetString split it: ByteA, the new size in
                ' place of bytes 4 to 7, ByteB, then Byte0.
                Dim Byte1 As Byte() = ByteA.Concat(New Byte() {CByte("&H" & Mid(TB, 1, 2)), CByte("&H" & Mid(TB, 3, 2)), CByte("&H" & Mid(TB, 5, 2)), CByte("&H" & Mid(TB, 7, 2))}).ToArray()
                Byte1 = Byte1.Concat(ByteB).ToArray()
                Byte1 = Byte1.Concat(Byte0).ToArray()

                Dim ByteC0 As List(Of Byte) = New List(Of Byte)()

                ' Each table key is written unchanged, followed by the new offset of the string
                ' that its old offset pointed to, which requires LL.Num to hold that old offset.
                ' If any old offset has no matching row, the save stops before anything is
                ' written, shows column ColC and returns False.
                For Each ByteCM As KeyValuePair(Of Byte(), Integer) In ByteList
                    ByteC0.AddRange(ByteCM.Key)
                    If StrID0.ContainsKey(ByteCM.Value) Then
                        ByteC0.AddRange(StrID0.Item(ByteCM.Value))
                    Else
                        ColC.Visibility = Visibility.Visible
                        MessageBox.Show("无法保存文件！找不到以下偏移地址：" & Hex(ByteCM.Value).PadLeft(8, "0"), "保存文件失败", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                        IsSave = False
                        Exit Function
                    End If
                Next

                ' After the table come ByteC, the 4-byte block length and the block itself,
                ' restoring the layout GetString reads. The file at Path is replaced in a single
                ' write.
                Byte1 = Byte1.Concat(ByteC0.ToArray()).ToArray()
                Byte1 = Byte1.Concat(ByteC).ToArray()
                Byte1 = Byte1.Concat(New Byte() {CByte("&H" & Mid(StrID, 1, 2)), CByte("&H" & Mid(StrID, 3, 2)), CByte("&H" & Mid(StrID, 5, 2)), CByte("&H" & Mid(StrID, 7, 2))}).ToArray()
                Byte1 = Byte1.Concat(StrBlock.ToArray()).ToArray()
                My.Computer.FileSystem.WriteAllBytes(Path, Byte1, False)
                SaveFileSub = True
                ' The saved text becomes the new baseline for the unsaved-changes checks and for
                ' ReCopy. Imported rows lose their IsNew flag, and the import and missing-offset
                ' columns are hidden.
                For Each LL As LngLine In Lng.Items.SourceCollection
                    LL.StrX = LL.Str3
                    LL.IsNew = False
                Next
                Col0.Visibility = Visibility.Collapsed
                ColC.Visibility = Visibility.Collapsed
                MessageBox.Show("文件已保存至：" & vbCrLf & Path, "保存文件完成", MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                Lng.Items.Refresh()
            End If
        Catch ex As Exception
            MessageBox.Show("无法保存文件！" & vbCrLf & vbCrLf & ex.Message, "保存文件失败", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
        End Try
        IsSave = False
    End Function

    ''' <summary>
    ''' 导出选择行 / Save Line Data
    ''' </summary>
    Private Sub SaveOut(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' Col0 is made visible by an import, and only then is the untranslated-only choice
            ' offered. Yes passes IsAll = False, which keeps only rows whose Str3 still equals
            ' Str1 ordinally.
            If Lng.SelectedItems.Count = 0 Then
                MessageBox.Show("没有选择任何行！", "错误", MessageBoxButton.OK, MessageBoxImage.Warning, MessageBoxResult.OK)
                Exit Sub
            End If
            Dim ss As String = ""
            If Col0.Visibility = Visibility.Visible Then
                Select Case MessageBox.Show("是否只导出未翻译的部分？" & vbCrLf & vbCrLf & "是：只导出译文与原文相同的部分。" & vbCrLf & vbCrLf & "否：导出全部已选择的内容。", "导出部分选择", MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Yes)
                    Case MessageBoxResult.Yes
                        ss = SaveOutSub(Lng.SelectedItems, False)
                    Case MessageBoxResult.No
                        ss = SaveOutSub(Lng.SelectedItems, True)
                    Case Else
                        Exit Sub
                End Select
            Else
                ss = SaveOutSub(Lng.SelectedItems, True)
            End If
            ' An empty result, from no matching rows or from an error inside SaveOutSub, is
            ' reported instead of writing a file.
            If ss.Length > 0 Then
                Dim SFD As New SaveFileDialog With _
                    {.Title = "选择要保存的文件位置和文件名", _
                     .CheckFileExists = False, _
                     .CheckPathExists = True, _
                     .ValidateNames = True, _
                     .RestoreDirectory = True, _
                     .DereferenceLinks = True, _
                     .Filter = "纯文本文件|*.txt;*.ini|全部文件|*.*", _
                     .FilterIndex = 1, _
                     .DefaultExt = ".txt", _
                     .AddExtension = True, _
                     .OverwritePrompt = True, _
                     .CreatePrompt = True}
                If SFD.ShowDialog = True Then
                    My.Computer.FileSystem.WriteAllText(SFD.FileName, ss, False, System.Text.Encoding.UTF8)
                    MessageBox.Show("文件已保存至：" & vbCrLf & SFD.FileName, "保存文件完成", MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                End If
            Else
                MessageBox.Show("依照您的选择，没有需要保存的内容。", "保存终止", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
            End If
        Catch
            MessageBox.Show("无法导出到所选文件！", "导出失败", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
        End Try
    End Sub

    ''' <summary>
    ''' 保存选择行
    ''' </summary>
    ''' <param name="LL">IEnumerable(Of LngLine)</param>
    ''' <param name="IsAll">IsAll</param>
    Private Function SaveOutSub(ByVal LL As IEnumerable, ByVal IsAll As Boolean) As String
        ' Writes one block per row: the ID, an A: line for Str1 and for Str2 when their columns
        ' are visible, a B: line for Str0 when its column is visible, and a C: line with the
        ' current text, with a blank line after each block. "||" markers become spaces so each
        ' value stays on one line, which also means an import brings line breaks back as spaces.
        ' Trim removes the final blank line, and any error yields an empty string.
        SaveOutSub = ""
        Try
            ' Each block is numbered with its row's ID, which import matches.
            Dim SB As New StringBuilder()
            If Not IsAll Then
                For Each L As LngLine In LL
                    ' The comparison is ordinal, so text that differs only in case still counts as
                    ' translated.
                    If String.CompareOrdinal(L.Str1, L.Str3) = 0 Then
                        SB.Append(L.ID.ToString() & vbCrLf)
                        If Col0.Visibility = Visibility.Visible Then SB.Append("A:" & L.Str1.Replace("||", " ") & vbCrLf)
                        If ColA.Visibility = Visibility.Visible Then SB.Append("A:" & L.Str2.Replace("||", " ") & vbCrLf)
                        If ColB.Visibility = Visibility.Visible Then SB.Append("B:" & L.Str0.Replace("||", " ") & vbCrLf)
                        SB.Append("C:" & L.Str3.Replace("||", " ") & vbCrLf & vbCrLf)
                    End If
                Next
            Else
                For Each L As LngLine In LL
                    SB.Append(L.ID.ToString() & vbCrLf)
                    If Col0.Visibility = Visibility.Visible Then SB.Append("A:" & L.Str1.Replace("||", " ") & vbCrLf)
                    If ColA.Visibility = Visibility.Visible Then SB.Append("A:" & L.Str2.Replace("||", " ") & vbCrLf)
                    If ColB.Visibility = Visibility.Visible Then SB.Append("B:" & L.Str0.Replace("||", " ") & vbCrLf)
                    SB.Append("C:" & L.Str3.Replace("||", " ") & vbCrLf & vbCrLf)
                Next
            End If
            SaveOutSub = SB.ToString().Trim()
        Catch
        End Try
    End Function

    ''' <summary>
    ''' 关闭窗口 / Close
    ''' </summary>
    Private Sub MainWindowClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Uses the same unsaved-changes test as OpenFile. Cancelling the prompt, a failed save or
        ' a save already running sets e.Cancel, so the window stays open.
        Try
            If Lng.HasItems = True Then
                Dim IsEdit As Boolean = False
                For Each LL As LngLine In Lng.Items.SourceCollection
                    If Not String.CompareOrdinal(LL.Str3, LL.StrX) = 0 Then
                        IsEdit = True
                        Exit For
                    End If
                Next
                If IsEdit = True Then
                    Select Case MessageBox.Show("是否保存文件？", "是否保存", MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Cancel)
                        Case MessageBoxResult.Cancel
                            e.Cancel = True
                        Case MessageBoxResult.Yes
                            If Not IsSave Then
                                If SaveFileSub() = False Then e.Cancel = True
                            Else
                                MessageBox.Show("由于另一存储进程正在进行中，因此暂时无法执行保存操作，请稍后再试。", "保存文件终止", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                                e.Cancel = True
                            End If
                    End Select
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 可以查找? / Can search Key
    ''' </summary>
    Private Sub CanSearchKey(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Try
            ' Search is enabled only when rows exist and the keyword is not empty.
            If Lng.HasItems = True AndAlso KeyWord.Text.Length > 0 Then
                e.CanExecute = True
            Else
                e.CanExecute = False
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 查找键值 / Search Key
    ''' </summary>
    Private Sub KWKD(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        Try
            ' Pressing Enter in the keyword box runs the same search as the command.
            If e.Key = Key.Enter Then
                SK()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 查找键值 / Search Key
    ''' </summary>
    Private Sub SearchKey(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        SK()
    End Sub

    Private Sub SK()
        Try
            ' Searches case-insensitively with ordinal matching, from the row after the selection
            ' to the end. If it did not start at the first row, it then searches again from the
            ' top. KWS index 1 searches Str1, and any other index searches Str3. With no selection
            ' LID stays 0, so one pass covers every row and the second pass is skipped.
            If Lng.HasItems = True AndAlso KeyWord.Text.Length > 0 Then
                Dim LID As Integer = 0
                If Lng.SelectedIndex >= 0 Then LID = Lng.SelectedIndex + 1
                If KWS.SelectedIndex = 1 Then '原文
                    For II As Integer = LID To Lng.Items.Count - 1
                        If CType(Lng.Items.Item(II), LngLine).Str1.IndexOf(KeyWord.Text, StringComparison.OrdinalIgnoreCase) >= 0 Then
                            Lng.SelectedIndex = II
                            Lng.ScrollIntoView(Lng.SelectedItem)
                            Exit Sub
                        End If
                    Next
                    ' The second pass scans the whole list, so the selected row itself is found
                    ' again when it is the only match.
                    If LID > 0 Then
                        For Each LL As LngLine In Lng.Items.SourceCollection
                            If LL.Str1.IndexOf(KeyWord.Text, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                Lng.SelectedItem = LL
                                Lng.ScrollIntoView(LL)
                                Exit Sub
                            End If
                        Next
                    End If
                Else '译文
                    For II As Integer = LID To Lng.Items.Count - 1
                        If CType(Lng.Items.Item(II), LngLine).Str3.IndexOf(KeyWord.Text, StringComparison.OrdinalIgnoreCase) >= 0 Then
                            Lng.SelectedIndex = II
                            Lng.ScrollIntoView(Lng.SelectedItem)
                            Exit Sub
                        End If
                    Next
                    If LID > 0 Then
                        For Each LL As LngLine In Lng.Items.SourceCollection
                            If LL.Str3.IndexOf(KeyWord.Text, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                Lng.SelectedItem = LL
                                Lng.ScrollIntoView(LL)
                                Exit Sub
                            End If
                        Next
                    End If
                End If
                ' This is reached only when neither pass found a match.
                MessageBox.Show("没有找到任何相关内容！", "查找完成", MessageBoxButton.OK, MessageBoxImage.Warning, MessageBoxResult.OK)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 可以翻译? / Can Tr
    ''' </summary>
    Private Sub CanTr(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Try
            ' Requires exactly one selected row with a non-empty Str1 and no save running.
            If IsSave = False AndAlso Lng.HasItems = True AndAlso Lng.SelectedItems.Count = 1 AndAlso CType(Lng.SelectedItem, LngLine).Str1.Length > 0 Then
                e.CanExecute = True
            Else
                e.CanExecute = False
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 可以翻译参考译文? / Can Tr X
    ''' </summary>
    Private Sub CanTrX(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Try
            ' Like CanTr, but it checks Str2 and also needs both TrA and TrB to be visible, which
            ' OpenFile arranges only when an other-source file was loaded.
            If IsSave = False AndAlso Lng.HasItems = True AndAlso TrA.Visibility = Visibility.Visible AndAlso TrB.Visibility = Visibility.Visible AndAlso Lng.SelectedItems.Count = 1 AndAlso CType(Lng.SelectedItem, LngLine).Str2.Length > 0 Then
                e.CanExecute = True
            Else
                e.CanExecute = False
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 翻译内容 / Translate
    ''' </summary>
    Private Sub Tr0(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Tr(0)
    End Sub

    ''' <summary>
    ''' 翻译内容 / Translate （日 - 中）
    ''' </summary>
    Private Sub Tr1(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Tr(1)
    End Sub

    ''' <summary>
    ''' 翻译内容 / Translate （英 - 中）
    ''' </summary>
    Private Sub Tr2(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Tr(2)
    End Sub
    ''' <summary>
    ''' 翻译内容 / Translate （日 - 中）
    ''' </summary>
    Private Sub Tr3(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Tr(3)
    End Sub

    ''' <summary>
    ''' 翻译内容
    ''' </summary>
    ''' <param name="Sel">翻译类型</param>
    Private Sub Tr(ByVal Sel As Integer)
        ' Sel chooses the text and language pair: 0 is Str1 from English, 1 is Str1 from Japanese,
        ' 2 is Str2 from English and 3 is Str2 from Japanese, each into zh-CN. The text is
        ' URL-escaped, and %7C is the escaped pipe that separates the pair.
        Try
            If Lng.HasItems = True Then
                If Lng.SelectedItems.Count = 1 Then
                    Dim FX As String = ""
                    Select Case Sel
                        Case 1
                            FX = Uri.EscapeDataString(CType(Lng.SelectedItem, LngLine).Str1) & "&langpair=ja%7Czh-CN"
                        Case 2
                            FX = Uri.EscapeDataString(CType(Lng.SelectedItem, LngLine).Str2) & "&langpair=en%7Czh-CN"
                        Case 3
                            FX = Uri.EscapeDataString(CType(Lng.SelectedItem, LngLine).Str2) & "&langpair=ja%7Czh-CN"
                        Case Else
                            FX = Uri.EscapeDataString(CType(Lng.SelectedItem, LngLine).Str1) & "&langpair=en%7Czh-CN"
                    End Select
                    ' The base address comes from the TranslateUrl application setting. The
                    ' request runs synchronously, so the window waits for the reply.
                    Dim RQ As WebRequest = WebRequest.Create(ConfigurationManager.AppSettings("TranslateUrl") & "?v=1.0&q=" & FX)
                    RQ.Credentials = CredentialCache.DefaultCredentials
                    Using ResPon As WebResponse = RQ.GetResponse()
                        Dim Da As String = New StreamReader(ResPon.GetResponseStream()).ReadToEnd()
                        ' The first 36 and last 51 characters of the reply are dropped, and the
                        ' rest replaces Str3. For example, a 100-character reply keeps characters
                        ' 37 to 49. A reply shorter than 87 characters makes Mid throw, and the
                        ' message box below reports it.
                        CType(Lng.SelectedItem, LngLine).Str3 = Mid(Da, 37, Da.Length - 36 - 51)
                    End Using

                    Lng.Items.Refresh()
                Else
                    MessageBox.Show("注意：每次只能选择一行内容！", "无法翻译多行", MessageBoxButton.OK, MessageBoxImage.Exclamation, MessageBoxResult.OK)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' 可以重置译文? / Can ReCopy
    ''' </summary>
    Private Sub CanReCopy(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Try
            ' The reset and copy commands need a selection and no running save. The CopyA and
            ' CopyB variants below also need their button visible, which OpenFile sets only when
            ' the matching file was loaded.
            If IsSave = False AndAlso Lng.HasItems = True AndAlso Lng.SelectedItems.Count > 0 Then
                e.CanExecute = True
            Else
                e.CanExecute = False
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 可以CopyA? / Can CopyA
    ''' </summary>
    Private Sub CanReCopy1(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Try
            If IsSave = False AndAlso Lng.HasItems = True AndAlso Lng.SelectedItems.Count > 0 AndAlso CopyA.Visibility = Visibility.Visible Then
                e.CanExecute = True
            Else
                e.CanExecute = False
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 可以CopyB? / Can CopyB
    ''' </summary>
    Private Sub CanReCopy2(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Try
            If IsSave = False AndAlso Lng.HasItems = True AndAlso Lng.SelectedItems.Count > 0 AndAlso CopyB.Visibility = Visibility.Visible Then
                e.CanExecute = True
            Else
                e.CanExecute = False
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 重置译文 / Reset
    ''' </summary>
    Private Sub ReCopy(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Restores each selected row to StrX, which SaveFileSub sets to the text last saved.
        Try
            For Each LL As LngLine In Lng.SelectedItems
                LL.Str3 = LL.StrX
            Next
            Lng.Items.Refresh()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' 原文-译文 / Reset
    ''' </summary>
    Private Sub CopyTo1(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' Overwrites the current text of each selected row with Str1, and ReCopy can restore
            ' the saved text afterwards.
            For Each LL As LngLine In Lng.SelectedItems
                LL.Str3 = LL.Str1
            Next
            Lng.Items.Refresh()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' 参考译文-译文 / Reset
    ''' </summary>
    Private Sub CopyTo2(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' Overwrites the current text of each selected row with Str2.
            For Each LL As LngLine In Lng.SelectedItems
                LL.Str3 = LL.Str2
            Next
            Lng.Items.Refresh()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 其它原文-译文 / Reset
    ''' </summary>
    Private Sub CopyTo3(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' Overwrites the current text of each selected row with Str0.
            For Each LL As LngLine In Lng.SelectedItems
                LL.Str3 = LL.Str0
            Next
            Lng.Items.Refresh()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 全选 / Select All
    ''' </summary>
    Private Sub SelAll(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Lng.SelectAll()
    End Sub

    ''' <summary>
    ''' 导入文件所有 / Load File All
    ''' </summary>
    Private Sub LoadFileAll(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Reads every chosen export file through LoadFileSub and applies each entry to the row
        ' with the same ID anywhere in the grid. Matched rows are flagged IsNew. If any row
        ' matched, Col0 is shown, which also enables the untranslated-only export choice.
        Try
            With New OpenFileDialog
                .CheckFileExists = True
                .CheckPathExists = True
                .Multiselect = True
                .ValidateNames = True
                .ReadOnlyChecked = False
                .ShowReadOnly = False
                .DereferenceLinks = True
                .Filter = "纯文本文件|*.txt;*.ini|全部文件|*.*"
                .FilterIndex = 1
                .AddExtension = True
                .DefaultExt = ".txt"
                .Title = "选择要导入的译文（可多选）"
                If .ShowDialog = True Then
                    Dim IA As Integer = 0
                    Dim LD As Dictionary(Of Integer, String) = LoadFileSub(.FileNames)
                    For Each LL As LngLine In Lng.Items.SourceCollection
                        If LD.ContainsKey(LL.ID) = True Then
                            LL.Str3 = LD.Item(LL.ID)
                            LL.IsNew = True
                            IA = IA + 1
                        End If
                    Next
                    If IA > 0 Then
                        Lng.Items.Refresh()
                        MessageBox.Show("导入行数：" & IA.ToString(), "导入成功", MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                        Col0.Visibility = Visibility.Visible
                    End If
                End If
            End With
        Catch
            MessageBox.Show("无法导入所选文件！", "导入失败", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
        End Try
    End Sub

    ''' <summary>
    ''' 导入文件 / Load File
    ''' </summary>
    Private Sub LoadFile(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Works like LoadFileAll but updates only the selected rows, so entries for other IDs are
        ' ignored.
        Try
            With New OpenFileDialog
                .CheckFileExists = True
                .CheckPathExists = True
                .Multiselect = True
                .ValidateNames = True
                .ReadOnlyChecked = False
                .ShowReadOnly = False
                .DereferenceLinks = True
                .Filter = "纯文本文件|*.txt;*.ini|全部文件|*.*"
                .FilterIndex = 1
                .AddExtension = True
                .DefaultExt = ".txt"
                .Title = "选择要导入的译文（可多选）"
                If .ShowDialog = True Then
                    Dim IA As Integer = 0
                    Dim LD As Dictionary(Of Integer, String) = LoadFileSub(.FileNames)
                    For Each LL As LngLine In Lng.SelectedItems
                        If LD.ContainsKey(LL.ID) = True Then
                            LL.Str3 = LD.Item(LL.ID)
                            LL.IsNew = True
                            IA = IA + 1
                        End If
                    Next
                    If IA > 0 Then
                        Lng.Items.Refresh()
                        MessageBox.Show("导入行数：" & IA.ToString(), "导入成功", MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                        Col0.Visibility = Visibility.Visible
                    End If
                End If
            End With
        Catch
            MessageBox.Show("无法导入所选文件！", "导入失败", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
        End Try
    End Sub

    ''' <summary>
    ''' 导入文件内容 / Load File
    ''' </summary>
    ''' <param name="FPS">FileNames</param>
    Private Function LoadFileSub(ByVal FPS() As String) As Dictionary(Of Integer, String)
        ' Parses the block format written by SaveOutSub. Files are split on blank lines and each
        ' block on CRLF with empty lines dropped, and a block counts only if its first line parses
        ' as an integer. The first trimmed line starting with "C:" supplies the text after those
        ' two characters; for example, "12", "A:foo", "C:bar" gives {12:"bar"}. Later blocks and
        ' later files replace earlier values for the same ID, and an error returns what was
        ' gathered so far.
        Dim LD As New Dictionary(Of Integer, String)()
        Try
            Dim StrNM As String = ""
            Dim IX As Integer = 0
            For Each FP As String In FPS
                Dim FC() As String = My.Computer.FileSystem.ReadAllText(FP, System.Text.Encoding.UTF8).Split(New String() {vbCrLf & vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim Str0 As String()
                For Each CB As String In FC
                    Str0 = CB.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                    If Integer.TryParse(Str0(0).Trim(), IX) Then
                        For Each Str1 As String In Str0
                            StrNM = Str1.Trim()
                            If Strings.Left(StrNM, 2) = "C:" Then
                                If LD.ContainsKey(IX) Then
                                    LD.Item(IX) = Right(StrNM, StrNM.Length - 2)
                                Else
                                    LD.Add(IX, Right(StrNM, StrNM.Length - 2))
                                End If
                                Exit For
                            End If
                        Next
                    End If
                Next
            Next
        Catch
        End Try
        Return LD
    End Function

    ''' <summary>
    ''' 简转繁 / To zh-TW
    ''' </summary>
    Private Sub CT(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ChineseTurn(True)
    End Sub

    ''' <summary>
    ''' 繁转简 / To zh-CN
    ''' </summary>
    Private Sub TC(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ChineseTurn(False)
    End Sub

    ''' <summary>
    ''' Converts Str3 of the one selected row between zh-CN and zh-TW through the same TranslateUrl
    ''' request and reply trimming as Tr, then replaces Str3 with the result.
    ''' </summary>
    Private Sub ChineseTurn(ByVal Sel As Boolean)
        Try
            If Lng.HasItems = True Then
                If Lng.SelectedItems.Count = 1 Then
                    Dim FX As String = ""
                    ' True asks for zh-CN to zh-TW and is reached from the Traditional menu item.
                    ' False asks for the reverse.
                    If Sel = True Then
                        FX = Uri.EscapeDataString(CType(Lng.SelectedItem, LngLine).Str3) & "&langpair=zh-CN%7Czh-TW"
                    Else
                        FX = Uri.EscapeDataString(CType(Lng.SelectedItem, LngLine).Str3) & "&langpair=zh-TW%7Czh-CN"
                    End If
                    Dim RQ As WebRequest = WebRequest.Create(ConfigurationManager.AppSettings("TranslateUrl") & "?v=1.0&q=" & FX)
                    RQ.Credentials = CredentialCache.DefaultCredentials
                    Using RES As WebResponse = RQ.GetResponse()
                        Dim Da As String = New StreamReader(RES.GetResponseStream()).ReadToEnd()
                        CType(Lng.SelectedItem, LngLine).Str3 = Mid(Da, 37, Da.Length - 36 - 51)
                    End Using
                    Lng.Items.Refresh()
                Else
                    MessageBox.Show("注意：每次只能选择一行内容！", "无法翻译多行", MessageBoxButton.OK, MessageBoxImage.Exclamation, MessageBoxResult.OK)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
