' Stand-in for the host program's libraries NORVORA and TELLERIO_DAL, which can't be had
' here. Only what the plug-in uses; messages go to standard error instead of dialogs.
Namespace NORVORA
    Public Module Extensions
        ''' <summary>The last Length characters, or the whole text when it is shorter.</summary>
        <Extension> Public Function Right(Text As String, Length As Integer) As String
            Return If(Text.Length > Length, Text.Substring(Text.Length - Length), Text)
        End Function

        <Extension> Public Function EqualsAny(Of T)(Value As T, ParamArray Values As T()) As Boolean
            Return Values.Contains(Value)
        End Function

        ''' <summary>The message, followed by those of the inner exceptions when IncludeInner is set.</summary>
        <Extension> Public Function GetFullErrorMessage(ex As Exception, IncludeInner As Boolean) As String
            Dim Msg As String = ex.Message
            While IncludeInner AndAlso ex.InnerException IsNot Nothing
                ex = ex.InnerException
                Msg &= Environment.NewLine & ex.Message
            End While
            Return Msg
        End Function

        <Extension> Public Function LastWriteTime(Asm As Assembly) As Date
            Return IO.File.GetLastWriteTime(Asm.Location)
        End Function

        <Extension> Public Function AssemblyVersion(Asm As Assembly) As Version
            Return Asm.GetName().Version
        End Function

        ''' <summary>The host's clock.</summary>
        Public Function myGetDateTime() As Date
            Return Now
        End Function
    End Module

    Public Module J2Dialogue
        Public Sub ErrorMsg(Message As String, Optional Title As String = "")
            Console.Error.WriteLine(If(Title = "", "", Title & ": ") & Message)
        End Sub
    End Module

    Public Module J2Logs
        Public Sub LogError(ex As Exception)
            Console.Error.WriteLine(ex.ToString())
        End Sub
    End Module
End Namespace

Namespace NORVORA.J2Errors
    Public Class myAppException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class
End Namespace

Namespace TELLERIO_DAL
    Public Class Transaction2
        Public Property TransactionHeader As New TransactionHeader
        Public Property ScaleReceiptData As New ScaleReceiptData
        Public Property TransactionLines As New List(Of TransactionLine)
    End Class

    Public Class TransactionHeader
        Public Property THDate As Date
    End Class

    Public Class ScaleReceiptData
        Public Property ScaleSerial As Byte
        Public Property ReceiptNo As String
    End Class

    Public Class TransactionLine
        Public Property RowNo As Integer
        Public Property Qty As Decimal
        Public Property TotValueTI As Decimal
        Public Property ItemObject As New Item
    End Class

    Public Class Item
        Public Property ItmType As Char
        Public Property ItmCode As String
    End Class
End Namespace
