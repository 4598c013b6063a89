Option Strict On
Option Explicit On

Imports atscomm
Imports atscomm.mStrings
Imports System.Text

''' <summary>
''' Builds camera CGI requests. Inputs can only be read and outputs only switched.
''' </summary>
Public Class cAxisIOParser
  Inherits cIOParser

  'Constants.
  Private Const CMDCHECKINPUT As String = "/axis-cgi/io/input.cgi?check="
  Private Const CMDACTIONOUTPUT As String = "/axis-cgi/io/output.cgi?action="
  Private Const INPUT As String = "input"
  ''' <summary>
  ''' Check responses are split into lines on LF.
  ''' </summary>
  Private Const LINER As String = vbLf

  'NOTE: only inputs can be verified.
  'NOTE: only outputs can be set.

  Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short)

    MyBase.New(address, username, password, timeout, usessl, deviceid)

  End Sub

  ''' <summary>
  ''' Only positive input numbers are sent, comma-separated: {1, 0, 3} gives "check=1,3". If none
  ''' are positive, no request is made.
  ''' </summary>
  Public Overrides Sub CheckInput(ByVal clientcontext As Short, ByVal inputs() As Integer)

    'Create the command string. Check multiple numbers.
    Dim firstinput As Boolean
    ' firstinput turns True after the first number is appended, so commas go only between
    ' numbers.
    Dim command As String = CMDCHECKINPUT

    'Check each input.
    Dim i As Integer
    For i = 0 To UBound(inputs)

      'NOTE: only checking input values > 0 here.
      If inputs(i) > 0 Then

        'Check for existing entries.
        If firstinput = True Then command &= ","

        'Append the next input.
        command &= cConvert.ToString(inputs(i))

        'Change the state.
        firstinput = True

      End If

    Next i

    'Check for execution.
    If firstinput = True Then

      'Execute the command.
      executeget(clientcontext, command, "CMDCHECKINPUT", True, Nothing, Nothing, "", "")

    End If

  End Sub

  ''' <summary>
  ''' Integer.MaxValue means no pulse. Output 2 with pulse 500 sends "action=2:/500\", and without
  ''' a pulse sends "action=2:/".
  ''' </summary>
  Public Overrides Sub ActivateOutput(ByVal clientcontext As Short, ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

    'NOTE: the maximum auto return time is: 2147483647 milliseconds.

    'Perform the action based on the pulse flag.
    Dim command As String = CMDACTIONOUTPUT

    'Set the output.
    command &= cConvert.ToString(output) & ":/"

    'Check for a return time.
    If pulse1 < Integer.MaxValue Then command &= cConvert.ToString(pulse1) & "\"

    'Execute a get command.
    executeget(clientcontext, command, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")

  End Sub

  ''' <summary>
  ''' Mirror of ActivateOutput: output 2 with pulse 500 sends "action=2:\500/".
  ''' </summary>
  Public Overrides Sub DeactivateOutput(ByVal clientcontext As Short, ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

    'NOTE: the maximum auto return time is: 2147483647 milliseconds.

    'Perform the action based on the pulse flag.
    Dim command As String = CMDACTIONOUTPUT

    'Set the output.
    command &= cConvert.ToString(output) & ":\"

    'Check for a return time.
    If pulse1 < Integer.MaxValue Then command &= cConvert.ToString(pulse1) & "/"

    'Execute a get command.
    executeget(clientcontext, command, "CMDACTIONOUTPUT", False, Nothing, Nothing, "", "")

  End Sub

  ''' <summary>
  ''' Expects lines like "inputN=V". Only 8-character lines starting with "input" count, so only
  ''' single-digit inputs and values are read. The text after the last LF is never processed.
  ''' </summary>
  Protected Overrides Function checkinputdatacallback(ByVal clientcontext As Short, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object) As Boolean

    'Define work variables.
    Dim firstvalue, secondvalue, metadatavalues As String
    Dim metadatalist As New List(Of String)

    'Convert to ASCII for processing.
    Dim contents As String = Encoding.ASCII.GetString(data, 0, datasize)

    'Parse the checked io values. One line per value.
    Dim checkiovalues() As String = Split(contents, LINER)

    'No check values.
    If UBound(checkiovalues) <= 0 Then Return True

    'Process the values.
    Dim i As Integer
    For i = 0 To UBound(checkiovalues) - 1

      'Each value must be 8 characters long.
      If checkiovalues(i).Length = 8 Then

        If checkiovalues(i).Substring(0, 5) = INPUT Then

          'Get the values.
          firstvalue = checkiovalues(i).Substring(5, 1)
          ' Character 6 is skipped without being checked.
          secondvalue = checkiovalues(i).Substring(7, 1)

          'Require two integers.
          If IsNumeric(firstvalue) And IsNumeric(secondvalue) Then

            'Format the metadata value.
            metadatavalues = AJoin(0, metadatamaincode, firstvalue, secondvalue)

            'Add the completed metadata value.
            metadatalist.Add(metadatavalues)

          End If

        End If

      End If

    Next i

    'Output the metadata if required.
    If metadatalist.Count > 0 Then
      ' All valid lines go out as one combined metadata value. No callback fires if none
      ' matched.
      metadatavalues = AJoin(1, metadatalist.ToArray)
      metadatacallback(clientcontext, deviceid, metadatavalues)
    End If

    'Done.
    Return True

  End Function

End Class
