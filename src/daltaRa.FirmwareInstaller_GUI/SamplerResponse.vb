#Region "Imports"

Imports System.IO
Imports System.Text
Imports daltaRaCommon

#End Region

''' <summary>
''' Sample responses from the Logger:<br/>
''' <![CDATA[<STX>IOST 10 00000 00011 00000<ETX>]]><br/>
''' <![CDATA[<STX>MOVE ABORTED: 4<ETX>]]><br/>
''' <![CDATA[<STX>MOVE ABORTED: 4<ETX>]]><br/>
''' 
''' In general, the responses from the Logger have this general structure:<br/>
''' (1) A STX character at the start of the response.<br/>
''' (2) The response message.<br/>
''' (3) A ETX character at the end of the response.
''' </summary>
Public Class SamplerResponse

#Region "Declarations"

    Private m_cc As CompletionCode
    Private m_message As String
    Private m_buffer As Char() = Nothing
    ''' <summary>
    ''' ASCII STX and ETX, checked against the first and last characters of a reply.
    ''' </summary>
    Public Const K_SOM As Integer = 2
    Public Const K_EOM As Integer = 3

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Construct the response object with just the message from the Logger. Default completion code is SUCCESS.
    ''' </summary>
    ''' <param name="message">contents of the response from the Logger</param>
    ''' <remarks>
    ''' </remarks>
    Public Sub New(ByVal message As String)
        ' Parse resets the code to UNDEFINED first, so the final value always comes from Parse.
        m_cc = CompletionCode.SUCCESS
        Parse(message)
    End Sub

#End Region

#Region "Overrides"

    Public ReadOnly Property Buffer() As Char()
        Get
            Return m_buffer
        End Get
    End Property

    ''' <summary>
    ''' Parse a given message.  It is expected to be in the format of a sampler message which includes the STX and ETX.
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub Parse(ByVal message As String)
        ' Resets these so a parse that exits early does not keep results from an earlier message.
        m_cc = CompletionCode.UNDEFINED
        m_message = String.Empty
        m_buffer = Nothing

        If String.IsNullOrEmpty(message) Then
            m_cc = CompletionCode.EMPTY_RESPONSE
            Exit Sub
        End If

        ReDim m_buffer(message.Length - 1)
        Dim reader As New StringReader(message)
        Dim l As Integer
        l = reader.Read(m_buffer, 0, message.Length)

        ' The start marker is checked before the end marker. On either failure, Message stays
        ' empty.
        If Microsoft.VisualBasic.Asc(m_buffer(0)) <> K_SOM Then
            m_cc = CompletionCode.SOM_ERROR
            Exit Sub
        End If

        If Microsoft.VisualBasic.Asc(m_buffer(l - 1)) <> K_EOM Then
            m_cc = CompletionCode.EOM_ERROR
            Exit Sub
        End If

        ' The fifth character (index 4, with STX at index 0) carries the completion code. Shorter
        ' frames stay UNDEFINED.
        If l > 4 Then
            m_cc = ConvertCompletionCode(m_buffer(4))
        End If

        ' Message keeps the leading STX and drops only the trailing ETX, so a 7-character frame
        ' gives a 6-character message.
        If l >= 6 Then
            Dim stb As New StringBuilder
            For i As Integer = 0 To l - 1 - 1
                stb.Append(m_buffer(i))
            Next
            m_message = stb.ToString
        End If
    End Sub

    ''' <summary>
    ''' Get the values from the response.  The values are assumed to be a series of 5 numeric characters separated by commas.<br/>
    ''' For example:<br/>
    ''' <![CDATA[<STX>IOST 10 00000 00011 00000<ETX>]]>.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Values() As String()
        Get
            If String.IsNullOrEmpty(m_message) Then
                Return Nothing
            End If
            ' A message without commas yields a one-element array.
            Dim command_values As String() = m_message.Split(New Char() {","c})
            Return command_values
        End Get
    End Property

    ''' <summary>
    ''' Completion code to be returned from the Logger.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CompletionCode() As CompletionCode
        Get
            Return m_cc
        End Get
        Set(ByVal value As CompletionCode)
            m_cc = value
        End Set
    End Property

    ''' <summary>
    ''' Get the response's message.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Message() As String
        Get
            Return m_message
        End Get
    End Property
#End Region

#Region "Support"

    ''' <summary>
    ''' Only the digits 0 to 4 are known. Any other character maps to UNDEFINED.
    ''' </summary>
    Private Function ConvertCompletionCode(ByVal ch As Char) As CompletionCode
        Select Case ch
            Case "0"c : Return CompletionCode.SUCCESS
            Case "1"c : Return CompletionCode.INVALID_COMMAND
            Case "2"c : Return CompletionCode.INVALID_STATE
            Case "3"c : Return CompletionCode.RANGE_ERROR
            Case "4"c : Return CompletionCode.NEGATIVE_Y_ERROR
            Case Else : Return CompletionCode.UNDEFINED
        End Select
    End Function

    Private Function ReturnCompletionCodeText() As String
        Return [Enum].GetName(GetType(CompletionCode), m_cc)
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Index 6 holds one ASCII digit, and subtracting 48 ('0') turns '3' into state 3. Any failure,
    ''' including a short or missing buffer, is swallowed and returns the enum's zero value.
    ''' </summary>
    Public Function GetMachineState() As EnumStateMachine
        Try
            Return CType(Microsoft.VisualBasic.Asc(m_buffer(6)) - 48, EnumStateMachine) ' two digit from 0 (zero), i.e. decimal 48
        Catch
        End Try
    End Function

    ''' <summary>
    ''' This and the index 12 and 14 readers have no length check, so a short frame throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Function MotorStatusByte() As String
        Return CStr(m_buffer(8))
    End Function

    Public Function GetIOStr_1() As String
        Dim _val As String = CType(m_buffer(12), String)
        Return _val
    End Function

    Public Function GetIOStr_2() As String
        Dim _val As String = CType(m_buffer(14), String)
        Return _val
    End Function

    ''' <summary>
    ''' {0} formats the enum by name, for example "Sampler error: RANGE_ERROR".
    ''' </summary>
    Public Function GetExceptionMessage() As String
        Return String.Format("Sampler error: {0}", m_cc)
    End Function

#End Region

End Class
