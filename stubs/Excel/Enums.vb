' Stand-in for Excel's object model: the enums the add-in uses, with Excel's values.
Namespace Microsoft.Office.Interop.Excel
    Public Enum Constants
        xlAutomatic = -4105
    End Enum
    Public Enum XlAutoFilterOperator
        xlAnd = 1
    End Enum
    Public Enum XlCalculation
        xlCalculationAutomatic = -4105
        xlCalculationManual = -4135
    End Enum
    Public Enum XlCellType
        xlCellTypeVisible = 12
    End Enum
    Public Enum XlConsolidationFunction
        xlCount = -4112
        xlMax = -4136
        xlSum = -4157
    End Enum
    Public Enum XlDeleteShiftDirection
        xlShiftUp = -4162
    End Enum
    Public Enum XlDirection
        xlUp = -4162
    End Enum
    Public Enum XlFormatConditionOperator
        xlLess = 6
    End Enum
    Public Enum XlFormatConditionType
        xlCellValue = 1
    End Enum
    Public Enum XlHAlign
        xlHAlignCenter = -4108
    End Enum
    Public Enum XlVAlign
        xlVAlignCenter = -4108
    End Enum
    Public Enum XlLayoutRowType
        xlTabularRow = 1
    End Enum
    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum
    Public Enum XlPasteSpecialOperation
        xlPasteSpecialOperationNone = -4142
    End Enum
    Public Enum XlPasteType
        xlPasteAll = -4104
        xlPasteFormats = -4122
        xlPasteFormulas = -4123
        xlPasteValues = -4163
    End Enum
    Public Enum XlPivotFieldOrientation
        xlHidden = 0
        xlRowField = 1
        xlColumnField = 2
        xlPageField = 3
        xlDataField = 4
    End Enum
    Public Enum XlPivotTableSourceType
        xlDatabase = 1
    End Enum
    Public Enum XlPivotTableVersionList
        xlPivotTableVersionCurrent = -1
    End Enum
    Public Enum XlRangeValueDataType
        xlRangeValueDefault = 10
    End Enum
    Public Enum XlReferenceStyle
        xlA1 = 1
    End Enum
    Public Enum XlSheetVisibility
        ''' <summary>
        ''' This stub has only xlSheetVisible; Excel's enum also has xlSheetHidden (0) and
        ''' xlSheetVeryHidden (2), so callers here must pass 0 as a plain number.
        ''' </summary>
        xlSheetVisible = -1
    End Enum
    Public Enum XlSortMethod
        xlPinYin = 1
    End Enum
    Public Enum XlSortOrder
        xlAscending = 1
        xlDescending = 2
    End Enum
    Public Enum XlSortOrientation
        xlSortRows = 2
        xlSortColumns = 1
    End Enum
    Public Enum XlYesNoGuess
        xlYes = 1
        xlNo = 2
    End Enum
End Namespace

Namespace Microsoft.Office.Core
    ' Imported by the add-in's files; it uses nothing from it.
    Public Class NamespacePlaceholder
    End Class
End Namespace
