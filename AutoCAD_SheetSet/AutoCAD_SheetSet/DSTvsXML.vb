' Converts sheet set files between DST and XML by passing every byte through a substitution table,
' and guards the DST file with marker files while it converts. DSTtoXML maps each byte forward
' through Lookup, and XMLtoDST maps it back by searching the table for the index that holds that
' byte. Both build the table on first use, so callers need not call InitLookup first. XMLtoDST
' calls UnlockDstFile to write a user and machine marker beside the DST file and deletes it in
' Finally. ConvertDST wraps DSTtoXML with a hidden ".midialock" marker that it keeps open during
' the conversion.
Imports System.Drawing.Text
Imports System
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices


Namespace AutoCAD_SheetSet
    ''' <summary>
    ''' Converts between the DST sheet set format and XML by substituting each byte through the
    ''' table below.
    ''' </summary>
    Public Module DSTvsXML
        ''' <summary>
        ''' The table is indexed by source byte value. It stays Nothing until InitLookup runs.
        ''' </summary>
        Private Lookup As Byte()

        Public Sub InitLookup()
            ' DSTtoXML indexes this array with every byte it reads, so it needs an entry for each
            ' value from 0 to 255.
            Lookup = New Byte() {140, 139, 142, 141, 136, 135, 138, 137, 132, _
            131, 134, 133, 128, 127, 130, 129, 124, 123, 126, _
            125, 120, 119, 122, 121, 116, 115, 118, 117, 112, _
            111, 114, 113, 172, 171, 174, 173, 168, 167, 170, _
            169, 164, 163, 166, 165, 160, 159, 162, 161, 156, _
            155, 158, 157, 152, 151, 154, 153, 148, 147, 150, _
            149, 144, 143, 146, 145, 204, 203, 206, 205, 200, _
            199, 202, 201, 196, 195, 198, 197, 192, 191, 194, _
            193, 188, 187, 190, 189, 184, 183, 186, 185, 180, _
            179, 182, 181, 176, 175, 178, 177, 236, 235, 238, _
            237, 232, 231, 234, 233, 228, 227, 230, 229, 224, _
            223, 226, 225, 220, 219, 222, 221, 216, 215, 218, _
            217, 212, 211, 214, 213, 208, 207, 210, 209, 12, _
            11, 14, 13, 8, 7, 10, 9, 4, 3, 6, _
            5, 0, 15, 2, 1, 252, 251, 254, 253, 248, _
            247, 250, 249, 244, 243, 246, 245, 240, 239, 242, _
            241, 44, 43, 46, 45, 40, 39, 42, 41, 36, _
            35, 38, 37, 32, 31, 34, 33, 28, 27, 30, _
            29, 24, 23, 26, 25, 20, 19, 22, 21, 16, _
            15, 18, 17, 76, 75, 78, 77, 72, 71, 74, _
            73, 68, 67, 70, 69, 64, 63, 66, 65, 60, _
            59, 62, 61, 56, 55, 58, 57, 52, 51, 54, _
            53, 48, 47, 50, 49, 108, 107, 110, 109, 104, _
            103, 106, 105, 100, 99, 102, 101, 96, 95, 98, _
            97, 92, 91, 94, 93, 88, 87, 90, 89, 84, _
            83, 86, 85, 80, 79, 82, 81}
        End Sub

        ' convert *.dst -> *.xml
        Public Function DSTtoXML(sDST As String, sXML As String) As String
            ' Builds the table lazily, so either conversion can be called first.
            If Lookup Is Nothing Then InitLookup()
            Try
                If sDST = sXML Then Return "DST 檔名舆 XML 檔名不能相同"
                If Not File.Exists(sDST) Then Return sDST + " 不存在"
                ' An existing XML output is removed before the DST file is read.
                If File.Exists(sXML) Then File.Delete(sXML)
                Dim bBuf As Byte() = File.ReadAllBytes(sDST)
                For i As Integer = 0 To bBuf.Length - 1
                    ' Each byte is replaced in place by the table entry at its own value, so the
                    ' output is the same length as the input.
                    bBuf(i) = Lookup(bBuf(i))
                Next
                File.WriteAllBytes(sXML, bBuf)
            Catch ex As Exception
                Return ex.Message
            End Try
            ' An empty string means success. Any failure returns a message.
            Return ""
        End Function
        ' convert *.xml -> *.dst (overwrites *.dst)
        Public Function XMLtoDST(sXML As String, sDST As String) As String
            If Lookup Is Nothing Then InitLookup()
            ' This stays "" if UnlockDstFile throws, so Finally then has no marker to delete.
            Dim unlockedfile As String = ""
            Try
                ' after convert dst, dst will locked by cad add-on , to solve lock problem, we need unlock firstly
                unlockedfile = UnlockDstFile(sDST)

                ' These checks run after the marker is created. Returning here still passes
                ' through Finally, which removes the marker.
                If sDST = sXML Then Return "XML 檔名與 DST 檔名不能相同"
                If Not File.Exists(sXML) Then Return sXML + " 不存在"
                ' The XML is read before the DST file is deleted, so an unreadable XML leaves the DST file.
                Dim bBuf As Byte() = File.ReadAllBytes(sXML)
                If File.Exists(sDST) Then
                    File.Delete(sDST)
                    ' If the DST file survives the delete, the call stops before writing.
                    If File.Exists(sDST) Then Return "不能刪除 DST 檔案 "
                End If
                ' This is a reverse lookup. Each byte takes the first index j whose entry equals
                ' it, scanning up to 256 entries per byte. A byte that no entry matches is left
                ' unchanged.
                For i As Integer = 0 To bBuf.Length - 1
                    Dim j = 0
                    For j = 0 To 255
                        If Lookup(j) = bBuf(i) Then
                            bBuf(i) = CByte(j)
                            Exit For
                        End If
                    Next
                Next
                File.WriteAllBytes(sDST, bBuf)
            Catch ex As Exception
                Return ex.Message
            Finally
                ' convert dst finished or stopped, delete unlocked file
                If unlockedfile <> "" Then File.Delete(unlockedfile)
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Writes "&lt;name&gt;(未解鎖).txt" beside the DST file, recording user and machine, and
        ''' returns its path. The caller deletes it once the DST file is written or the write stopped.
        ''' </summary>
        Public Function UnlockDstFile(dstPath As String) As String
            Dim txtPath As String = Path.GetFileNameWithoutExtension(dstPath)
            ' For example, "D:\a\b.dst" gives "D:\a\b(未解鎖).txt" in the same folder.
            Dim unlockedPath As String = Path.Combine(Path.GetDirectoryName(dstPath), txtPath & "(未解鎖).txt")

            Try
                ' If the marker cannot be deleted, for example because another process holds it
                ' open, the catch reports who wrote it.
                File.Delete(unlockedPath)
            Catch ex As Exception
                Dim s = ""
                Try
                    ' FileShare.ReadWrite lets the marker be read while its owner still has it
                    ' open. Blank lines are dropped from the collected text.
                    Dim stream = New FileStream(unlockedPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim reader = New StreamReader(stream)
                    Using reader
                        Dim line_ As [String] = reader.ReadLine()
                        While Not reader.EndOfStream
                            If line_ <> "" Then
                                s &= line_ & vbCrLf
                            End If
                            line_ = reader.ReadLine()
                        End While
                    End Using
                Catch ex2 As Exception
                End Try
                s = s.Trim()
                ' If the marker text is empty, the caller gets a generic lock message. Otherwise
                ' the marker's content is included in the exception.
                If s = "" Then
                    Throw New Exception("不能寫入 DST 檔案(dst檔案同時被其他程式鎖定)")
                Else
                    Throw New Exception("解鎖檔案:" & System.Environment.NewLine & s.Trim)
                End If
            End Try

            ' get  and keep locking information string
            Try
                ' Tries an exclusive write open of the DST file and closes it at once. A failure
                ' here is ignored and does not stop the marker from being created.
                Dim stream = New FileStream(dstPath, FileMode.Open, FileAccess.Write, FileShare.None)
                stream.Close()
            Catch ex As Exception
            End Try

            Dim s2 As FileStream
            Dim sw2 As StreamWriter
            ' CreateNew throws if the marker reappeared after the delete. That exception reaches
            ' XMLtoDST's catch.
            s2 = New FileStream(unlockedPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
            sw2 = New StreamWriter(s2)
            Using sw2
                sw2.WriteLine("本檔案已經解鎖。" & System.Environment.NewLine & "解鎖人:" & System.Environment.UserName)
                sw2.WriteLine(System.Environment.NewLine)
                sw2.WriteLine("解鎖電腦:" & System.Environment.MachineName)
                sw2.WriteLine(System.Environment.NewLine)
                sw2.Close()
            End Using
            Return unlockedPath
        End Function


        ''' <summary>
        ''' Returns True only when the XML exists and DSTtoXML reported no error. Otherwise it sets
        ''' msg.
        ''' </summary>
        Public Function ConvertDST(dstPath As String, Optional ByRef msg As String = "", Optional checkdup As Boolean = False) As Boolean
            If Not FileIO.FileSystem.FileExists(dstPath) Then
                msg = "檔案不存在: " + dstPath
                Return False
            End If
            ' Replaces the last three characters of the path, so "D:\s\a.dst" gives "D:\s\a.xml"
            ' and "D:\s\a.midialock".
            Dim sXMLTemp As String = dstPath.Substring(0, dstPath.Length - 3) + "xml"
            Dim sDSTconverting As String = dstPath.Substring(0, dstPath.Length - 3) + "midialock"

            Try
                ' DeleteFile throws when the marker is missing or in use, so the error is ignored
                ' here. A marker that still exists means another process holds it.
                FileIO.FileSystem.DeleteFile(sDSTconverting)
            Catch ex As Exception
            End Try
            If FileIO.FileSystem.FileExists(sDSTconverting) Then
                msg = "不能轉換 DST，因為 dst 檔案正在被其他程式使用"
                Return False
            End If
            Dim fsSaveName As FileStream = New FileStream(sDSTconverting, FileMode.CreateNew, FileAccess.Write, FileShare.None)
            Dim swSaveName As StreamWriter = New StreamWriter(fsSaveName)
            swSaveName.Write(("這個檔案是AutoCAD軟體轉換DST檔案時為了鎖定DST檔案所產生的臨時檔案。" & System.Security.Principal.WindowsIdentity.GetCurrent().Name.ToString().Split("\"c).Last() & "正在轉換。此時使用者" + System.Security.Principal.WindowsIdentity.GetCurrent().Name.ToString().Split("\"c).First() + "無法打開和修改DST檔案。"))
            swSaveName.Flush()
            swSaveName.Close()
            IO.File.SetAttributes(sDSTconverting, File.GetAttributes(sDSTconverting) Or FileAttributes.Hidden)
            ' Reopens the marker with FileShare.Read for the length of the conversion, so other
            ' processes can read it but cannot write or delete it.
            fsSaveName = New FileStream(sDSTconverting, FileMode.Open, FileAccess.Write, FileShare.Read)
            Dim rsltstr As String = DSTvsXML.DSTtoXML(dstPath, sXMLTemp)
            fsSaveName.Close()
            Try
                FileIO.FileSystem.DeleteFile(sDSTconverting)
            Catch ex As Exception
            End Try
            ' Either a missing XML or a non-empty message from DSTtoXML counts as failure.
            If Not FileIO.FileSystem.FileExists(sXMLTemp) OrElse rsltstr <> "" Then
                msg = "打開文件進行轉檔時失敗，檔案類型或路徑不正確。" + dstPath + " (sXMLTemp = " + sXMLTemp
                Return False
            End If

            Return True
        End Function

    End Module
End Namespace
