''' <summary>
''' Runs one function of SentPrecio.Precio: example.exe FUNCTION [ARGUMENT ...], the arguments in the order of
''' that function's parameters. Prints the Boolean, or each row of the DataTable as column=value pairs.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim result = CallByName(New SentPrecio.Precio, args(0), CallType.Method, args.Skip(1).ToArray())
        If TypeOf result Is DataTable Then
            For Each row As DataRow In result.Rows
                Console.WriteLine(String.Join(" ", row.Table.Columns.Cast(Of DataColumn).Select(
                    Function(c) c.ColumnName & "=" & If(TypeOf row(c) Is Byte(), row(c).Length & " bytes", row(c).ToString()))))
            Next
        Else
            Console.WriteLine(result)
        End If
    End Sub
End Module
