' Sends a one-byte on or off command over a serial port, either from two buttons or from the
' command line. The first argument sets the port name, and a second argument makes the form send
' its command and close at once. Each send opens the port, writes one character and closes it
' again, so the port is not held open between clicks.
Imports System.IO.Ports

Public Class Form1
    Public COMName As String
    Public COMStatus As Integer
    Public COMResponse As Short

    Public OnCode As Short = &H99
    Public OffCode As Short = &H11
    Public StatusCode As Short = &H22
    Public CODE As Short
    Public Status As Integer

    ''' <summary>
    ''' Sends the off byte as the form closes; any exception, such as one from a port that is not
    ''' open, only goes to debug output.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            SerialPort1.Write(Convert.ToChar(OffCode))
            SerialPort1.Close()
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine(ex.ToString)
        End Try
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If My.Application.CommandLineArgs.Count >= 1 Then
            SerialPort1.PortName = My.Application.CommandLineArgs(0)
            For Each arg In My.Application.CommandLineArgs
                Label1.Text = Label1.Text + ControlChars.NewLine + arg
            Next
        End If

        ' Uses a single-byte code page so that each code character goes out as one byte of the
        ' same value, for example 0x99.
        SerialPort1.Encoding = System.Text.Encoding.GetEncoding(28605)
        If My.Application.CommandLineArgs.Count >= 2 Then

            Try
                SerialPort1.Open()
            Catch ex As Exception
                MsgBox(ex.ToString, MsgBoxStyle.Critical, "Error while opening COM Port")
                Me.Close()
                Exit Sub
            End Try
            ' Any second argument other than TurnOn or TurnOff opens and closes the port without
            ' sending anything.
            If My.Application.CommandLineArgs(1) = "TurnOn" Then
                SerialPort1.Write(Convert.ToChar(OnCode))
            ElseIf My.Application.CommandLineArgs(1) = "TurnOff" Then
                SerialPort1.Write(Convert.ToChar(OffCode))
            End If
            SerialPort1.Close()
            Me.Close()
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            SerialPort1.Open()
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Error while opening COM Port")
            Exit Sub
        End Try
        SerialPort1.Write(Convert.ToChar(OnCode))
        SerialPort1.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Try
            SerialPort1.Open()
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical, "Error while opening COM Port")
            Exit Sub
        End Try
        SerialPort1.Write(Convert.ToChar(OffCode))
        SerialPort1.Close()
    End Sub
End Class
