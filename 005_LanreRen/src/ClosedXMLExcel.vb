' Copies surface statistics into a named sheet of an existing workbook and saves it back to the
' same file. Element 0 fills column B under the document name in B1, and element i fills column
' i+3, so column C is left as it was. Each field has a fixed row.
Imports ClosedXML.Excel

Public Class ClosedXMLExcel
    Public Function SdataExportClosedXMLExcel(filename As String, sheetname As String, _
                                             ByVal surfData As SurfDataInfo, AdocName As String) As Boolean

        ' With surfDataNo of 4, elements 1 to 3 go to columns D to F; with 1 or less, the loop
        ' does not run.
        Dim arcount As Integer = surfData.surfDataNo - 1
        ' True is set only after Save finishes; an exception while opening or saving is passed to
        ' the caller rather than returning False.
        SdataExportClosedXMLExcel = False

        Using wb As New XLWorkbook(filename)


            Dim ws = wb.Worksheet(sheetname)
            ws.Cell(1, 2).Value = AdocName
            ws.Cell(2, 2).Value = surfData.surfData(0).SurfName
            ws.Cell(3, 2).Value = surfData.surfData(0).SurfAverage
            ws.Cell(5, 2).Value = surfData.surfData(0).SurfMaxVal
            ws.Cell(7, 2).Value = surfData.surfData(0).SurfMinVal
            ws.Cell(9, 2).Value = surfData.surfData(0).SurfDataNo
            ws.Cell(11, 2).Value = surfData.surfData(0).SurfArea
            ws.Cell(15, 2).Value = surfData.surfData(0).Kanri80
            ws.Cell(17, 2).Value = surfData.surfData(0).Kanri50
            ws.Cell(19, 2).Value = surfData.surfData(0).Kanri100

            ' Row numbers must stay the same as the column B block above so that each field lines
            ' up across all columns.
            For i As Integer = 1 To arcount
                ws.Cell(2, i + 3).Value = surfData.surfData(i).SurfName
                ws.Cell(3, i + 3).Value = surfData.surfData(i).SurfAverage
                ws.Cell(5, i + 3).Value = surfData.surfData(i).SurfMaxVal
                ws.Cell(7, i + 3).Value = surfData.surfData(i).SurfMinVal
                ws.Cell(9, i + 3).Value = surfData.surfData(i).SurfDataNo
                ws.Cell(11, i + 3).Value = surfData.surfData(i).SurfArea
                ws.Cell(15, i + 3).Value = surfData.surfData(i).Kanri80
                ws.Cell(17, i + 3).Value = surfData.surfData(i).Kanri50
                ws.Cell(19, i + 3).Value = surfData.surfData(i).Kanri100
            Next i

            wb.Save()
            SdataExportClosedXMLExcel = True

        End Using

    End Function

End Class
