Imports atscomm


''' <summary>
''' Switches a binary output by posting an XML document to /setup.xml, for device types 1 and 2
''' only; any other type returns without a request. The template's &lt;nortevio1&gt; placeholder
''' becomes the entry ID, 150 plus the output number, and &lt;nortevio2&gt; becomes 1 to activate or
''' 0 to deactivate, so switching output 2 on sends ID 152 with value 1. Both posts use the command
''' name OUTPUT and the caller's clientcontext. The constructor fixes the cache size at 1024, and
''' the attach and execute data callbacks discard whatever the device returns.
''' </summary>
Public Class cSpecialParser
    Inherits cHTTPParser


    '/****************************************************************************
    '*
    '*       Definitions
    '*
    '****************************************************************************

    '/* outputsetting */
    Private Const POSEIDONOUTPUTDATA As String = "<?xml version=""1.0"" encoding=""utf-8""?><Root><BinaryOutSet><Entry><ID><nortevio1></ID><Value><nortevio2></Value></Entry></BinaryOutSet></Root>"

    '/****************************************************************************
    '*
    '*       constructor
    '*
    '****************************************************************************

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer)
        MyBase.New(address, username, password, timeout, 1024, False, usessl, False)
    End Sub


    Public Sub ActivateOutput(ByVal clientcontext As Short, ByVal devicetype As Integer, ByVal output As Integer)
        Dim page As String
        Dim data As String

        Select Case devicetype
            Case 1, 2
                '/* Fisheye/Panomera */
                page = "/setup.xml"
                data = POSEIDONOUTPUTDATA.Replace("<nortevio1>", cConvert.ToString(150 + output))
                data = data.Replace("<nortevio2>", "1")
                executepost(clientcontext, page, "OUTPUT", data)

            Case Else
                '/* unsupported device type. */
                Return
        End Select
    End Sub


    Public Sub DeactivateOutput(ByVal clientcontext As Short, ByVal devicetype As Integer, ByVal output As Integer)
        Dim page As String
        Dim data As String

        Select Case devicetype
            Case 1, 2
                '/* Fisheye/Panomera */
                page = "/setup.xml"
                data = POSEIDONOUTPUTDATA.Replace("<nortevio1>", cConvert.ToString(150 + output))
                data = data.Replace("<nortevio2>", "0")
                executepost(clientcontext, page, "OUTPUT", data)

            Case Else
                '/* unsupported device type. */
                Return
        End Select
    End Sub


    Protected Overrides Sub attachdatacallback(ByVal data() As Byte, ByVal datasize As Integer)

    End Sub


    Protected Overrides Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    End Sub
End Class
