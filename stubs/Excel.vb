' Stand-in for Microsoft.Office.Interop.Excel (a host program's COM interface, served by no
' registry). It holds only the members that z0xls.sPrintFileWithPrinterId calls, as IUnknown-based
' COM interfaces with Excel's interface ids; stubs/ole32.c serves a plain Excel stand-in behind them.
Namespace Microsoft.Office.Interop.Excel

    <ComImport, Guid("000208D5-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface Application
        Property AlertBeforeOverwriting As Boolean
        Property DisplayAlerts As Boolean
        Property ScreenUpdating As Boolean
        ReadOnly Property Workbooks As Workbooks
        Sub Quit()
    End Interface

    <ComImport, Guid("000208DB-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface Workbooks
        ''' <summary>
        ''' Every argument after Filename must be passed here, while the Excel interop assembly
        ''' marks them optional, so a caller of the real Open can give the file name alone.
        ''' </summary>
        Function Open(Filename As String, UpdateLinks As Object, [ReadOnly] As Object, Format As Object,
                      Password As Object, WriteResPassword As Object, IgnoreReadOnlyRecommended As Object,
                      Origin As Object, Delimiter As Object, Editable As Object, Notify As Object,
                      Converter As Object, AddToMru As Object, Local As Object, CorruptLoad As Object) As Workbook
        Sub Close()
    End Interface

    <ComImport, Guid("000208DA-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface Workbook
        ReadOnly Property Worksheets As Sheets
        Sub Close(SaveChanges As Object, Filename As Object, RouteWorkbook As Object)
    End Interface

    <ComImport, Guid("000208D7-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface Sheets
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(Index As Object) As Object
    End Interface

    <ComImport, Guid("000208D8-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface Worksheet
        Sub PrintOut(From As Object, [To] As Object, Copies As Object, Preview As Object,
                     ActivePrinter As Object, PrintToFile As Object, Collate As Object, PrToFileName As Object)
    End Interface

End Namespace
