' Appends output lines to DdeOutPut.Txt and log lines to DDeLog.Txt, both relative to the current
' directory, under one shared lock. WriteAdvice holds lines in a queue while Reading.txt exists or
' the output file is locked, and the next write that gets through flushes the queue ahead of its
' own line. Writing.txt exists only while such an attempt is under way.
Imports System.IO

Module GeneralTools
    Private objLocker As New Object

    ''' <summary>
    ''' Lines held back by WriteAdvice, always read and changed under objLocker.
    ''' </summary>
    Private Lines2Write As New List(Of String)
    Private Trade_File_Name As String = "DdeOutPut.Txt"
    Private Log_File_Name As String = "DDeLog.Txt"
    Private Writing_File_Name As String = "Writing.txt"
    Private Reading_File_Name As String = "Reading.txt"

    Public Function ClearContextFiles() As Boolean
        Try
            ' Truncates the output file, creating it if missing.
            System.IO.File.WriteAllText(Trade_File_Name, "")

            Return True
        Catch ex As Exception
            Write2Log("ClearContextFiles Err : " + ex.Message)
            Return False
        End Try
    End Function

    Public Function WriteAdvice(ByVal Str As String) As Boolean
        Try
            If Str = "" Then
                Return False
            End If

            ' While Reading.txt exists the line is only queued and True is returned; it reaches
            ' the file with a later call.
            If File.Exists(Reading_File_Name) Then
                SyncLock (objLocker)
                    Lines2Write.Add(Str)
                End SyncLock
                Return True
            End If

            File.WriteAllText(Writing_File_Name, "")

            Try
                Dim Line2Write As String = ""
                SyncLock (objLocker)

                    ' A missing output file is not locked, and the append creates it. When
                    ' locked, this line is queued after the others.
                    If Not IsFileLocked(New FileInfo(Trade_File_Name)) Then

                        ' Queued lines go out first, in arrival order, in one append: queue
                        ' ["a","b"] and Str "c" append a, b and c, each followed by a newline.
                        While Lines2Write.Count > 0
                            Line2Write &= Lines2Write(0) + ControlChars.NewLine
                            Lines2Write.RemoveAt(0)
                        End While

                        Line2Write &= Str + ControlChars.NewLine

                        File.AppendAllText(Trade_File_Name, Line2Write, System.Text.Encoding.UTF8)
                    Else
                        Lines2Write.Add(Str)
                    End If

                End SyncLock
            Catch ex As Exception
                ' A failed append is logged and the call still returns True; the marker file is
                ' deleted either way.
                GeneralTools.Write2Log("WriteAdvice v1.0 Err : " & ex.Message, True, True)
            Finally
                File.Delete(Writing_File_Name)
            End Try

            Return True

        Catch ex As Exception
            Write2Log("WriteAdvice Err : " & ex.Message)
            Return False
        End Try
    End Function

    Public Function Write2Log(ByVal Str As String, Optional ByVal NewLine As Boolean = True, Optional ByVal ShowTime As Boolean = True) As Boolean
        Try
            SyncLock (objLocker)
                Dim LogWrite As StreamWriter
                Dim Msg As String = ""
                ' Timestamps use the current culture's short date and long time.
                If ShowTime Then
                    Msg = Now.ToShortDateString & " | " & Now.ToLongTimeString & " = " + Str
                Else
                    Msg = Str
                End If
                LogWrite = System.IO.File.AppendText(Log_File_Name)

                ' With NewLine False the next message continues on the same line.
                If NewLine Then LogWrite.WriteLine(Msg) Else LogWrite.Write(Msg)

                LogWrite.Flush()
                LogWrite.Close()
            End SyncLock
            Return True
        Catch ex As Exception
            ' Failures go back to the caller rather than being reported as False.
            Throw ex
        End Try
    End Function

    Public Function IsFileLocked(ByVal File As FileInfo) As Boolean
        Try
            Dim stream As FileStream = Nothing
            Try
                ' Only an IOException other than a missing file means locked. Other errors are
                ' logged and treated as unlocked.
                stream = File.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Catch ex As FileNotFoundException
                ' This catch has to precede the IOException one, since FileNotFoundException
                ' derives from IOException.
                Return False
            Catch ex As IOException
                Return True
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
            Return False
        Catch ex As Exception
            Write2Log("Files_Controls IsFileLocked ERR : " & ex.Message & " Place :" & ex.StackTrace)
            Return False
        End Try
    End Function
End Module
