' Holds the current user's identifiers and user row, and runs startup file chores: a library
' update and the unpacking of bundled RAR archives. Each chore catches its own exceptions and
' traces them, so callers never see a failure. The unpack routines check for and delete files
' relative to the process's current directory, but extract from a path built from the given
' folder.
Imports PCLASS_B001.pub.Class_Log
Imports PCLASS_B001.pub.Tools
Imports PCLASS_B001.pub
Imports PCLASS_C001.pub
Imports System.IO
Imports libUser

Public Class clsTUserMod

    Public sVVUser As New libUser.clsTVVReg
    Private gdsVVUser As New dsVVUser


    Dim newVVUserID, newVVCoID As String
    ''' <summary>
    ''' NewVVUSERSRow makes a row shaped like the table but not added to it, so this default user
    ''' row lives only in this field until the property replaces it.
    ''' </summary>
    Dim newVvUserInfo As dsVVUser.VVUSERSRow = gdsVVUser.VVUSERS.NewVVUSERSRow
    Public Property gVVUserID() As String
        Get
            Return newVVUserID
        End Get
        Set(ByVal value As String)
            newVVUserID = value
        End Set
    End Property
    Public Property gVvCoId() As String
        Get
            Return newVVCoID
        End Get
        Set(ByVal value As String)
            newVVCoID = value
        End Set
    End Property
    Public Property gVvUserInfo() As dsVVUser.VVUSERSRow
        Get
            Return newVvUserInfo
        End Get
        Set(ByVal value As dsVVUser.VVUSERSRow)
            newVvUserInfo = value
        End Set
    End Property

    Public Sub CheckUpdateFile()
        Try
            Dim sVVUpdate As New libUser.clsTUpdate
            sVVUpdate.UpdateFileMe()
            Console.WriteLine("完成更新")
        Catch ex As Exception
            ' Besides being traced, the failure message is printed to the console.
            clsTTrace.TraceError(ex) : Console.WriteLine("出错:" + ex.Message)
        End Try
    End Sub

    Public Sub UnrarHelpFile(ByVal strPathTo As String)
        Try
            If File.Exists("SPOS.rar") Then
                Dim sRar As New clsTRar
                ' Swapping in the short name Progra~1 removes the space from that part of the
                ' path, and the trailing backslash lets the archive name be appended.
                strPathTo = strPathTo.Replace("Program Files", "Progra~1") + "\"
                Dim strPathFileFrom As String = strPathTo & "SPOS.rar"
                ' The old help file is removed before extraction, so the unpacked copy takes its
                ' place.
                System.IO.File.Delete("SPOS.chm")
                sRar.UnRARSpaceFile(strPathFileFrom, strPathTo)
                ' Waits three seconds after extraction before the archive is deleted.
                System.Threading.Thread.Sleep(3000)
                System.IO.File.Delete("SPOS.rar")

            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
    End Sub

    Public Sub UnrarOfficeFiles(ByVal strPathTo As String)
        Try
            If File.Exists("office.rar") Then
                Dim sRar As New clsTRar
                strPathTo = strPathTo.Replace("Program Files", "Progra~1") + "\"
                Dim strPathFileFrom As String = strPathTo & "office.rar"
                System.IO.File.Delete("office.dll")
                sRar.UnRARSpaceFile(strPathFileFrom, strPathTo)
                System.Threading.Thread.Sleep(3000)
                System.IO.File.Delete("office.rar")

            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        ' Each archive has its own Try, so a failure on one does not stop the others from
        ' unpacking.
        Try
            If File.Exists("Microsoft.Vbe.Interop.rar") Then
                Dim sRar As New clsTRar
                strPathTo = strPathTo.Replace("Program Files", "Progra~1") + "\"
                Dim strPathFileFrom As String = strPathTo & "Microsoft.Vbe.Interop.rar"
                System.IO.File.Delete("Microsoft.Vbe.Interop.dll")
                sRar.UnRARSpaceFile(strPathFileFrom, strPathTo)
                System.Threading.Thread.Sleep(3000)
                System.IO.File.Delete("Microsoft.Vbe.Interop.rar")

            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        Try
            If File.Exists("Microsoft.Office.Interop.Excel.rar") Then
                Dim sRar As New clsTRar
                strPathTo = strPathTo.Replace("Program Files", "Progra~1") + "\"
                Dim strPathFileFrom As String = strPathTo & "Microsoft.Office.Interop.Excel.rar"
                System.IO.File.Delete("Microsoft.Office.Interop.Excel.dll")
                sRar.UnRARSpaceFile(strPathFileFrom, strPathTo)
                System.Threading.Thread.Sleep(3000)
                System.IO.File.Delete("Microsoft.Office.Interop.Excel.rar")

            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
    End Sub



End Class
