Imports System.IO
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Data.Common
Imports System

Imports JK_Bibliotekax_4.JK_Module1

Module JK_Split_String_With_Quotes_Module

 Function JK_Split_String_With_Quotes(ByVal input_String_HasFieldsEnclosedInQuotes As String, ByVal delimiter As String) As String()

  ' Returned as-is if parsing throws, so callers get an empty array after the warning.
  Dim vArray() As String = {}

  Try

   Dim vMemoryStream As New MemoryStream()
   Dim vStreamWriter As New StreamWriter(vMemoryStream)
   vStreamWriter.Write(input_String_HasFieldsEnclosedInQuotes)
   vStreamWriter.Flush()
   ' Rewind after flushing; otherwise the parser starts at the end of the stream and finds no
   ' data.
   vMemoryStream.Position = 0

   Using vTextFieldParser As New FileIO.TextFieldParser(vMemoryStream)
    vTextFieldParser.TextFieldType = FileIO.FieldType.Delimited
    vTextFieldParser.Delimiters = New String() {delimiter}
    vTextFieldParser.HasFieldsEnclosedInQuotes = True

    'This reads the first line of the text

    vArray = If(vTextFieldParser.ReadFields(), vArray)

    ' Each pass overwrites vArray, so only the last line's fields are returned.
    Do Until vTextFieldParser.EndOfData 'Check to see if we are at the end of the text

     'This reads the remaining lines in the text
     vArray = vTextFieldParser.ReadFields()

    Loop

   End Using

  Catch ex As Exception
   JK_Bibliotekax_4.JK_Module1._Bledy_Obsluga_Komunikatow_Catch("#CBłąd (JK_Split_String_With_Quotes)", ex, JK_Bibliotekax_4.JK_Funkcje_Graficzne._Tlo.Czerwone, JK_Bibliotekax_4.JK_Funkcje_Graficzne._Ikona.ostrzeżenie_C)
  End Try

  Return vArray

 End Function

End Module
