Option Strict On
Option Explicit On

Friend Class BExPrecInstConst

    ''' <summary>
    ''' The old and new analyzer names below hold the same value.
    ''' </summary>
    Public Const cSapBExXLAName As String = "SAP.BusinessExplorer.Analyzer"
    ''' <summary>
    ''' Macro names use the "workbook!macro" form that Excel's Application.Run expects. This first
    ''' set targets the sapbexp.xla add-in.
    ''' </summary>
    Public Const cMacroConnection As String = "sapbexp.xla!SAPBEX0serverLaunch"
    Public Const cMacroRefresh As String = "sapbexp.xla!SAPBEXrefresh"
    Public Const cMacroCreateHeader As String = "sapbexp.xla!CreateHeader"
    Public Const cMacroCreateFooter As String = "sapbexp.xla!CreateFooter"
    Public Const cMacroPerformOlapCMD As String = "sapbexp.xla!PerformOlapCommand"
    Public Const cMacroGetPid As String = "sapbexp.xla!GetPid"
    Public Const cMacroConnected As String = "sapbexp.xla!SAPBEXConnected"

    Public Const cNewSapBExXLAName As String = "SAP.BusinessExplorer.Analyzer"
    ''' <summary>
    ''' This second set targets BExAnalyzer.xla. Besides the workbook name, its refresh and
    ''' connected macros also differ in macro name from the first set.
    ''' </summary>
    Public Const cNewMacroConnection As String = "BExAnalyzer.xla!SAPBEX0serverLaunch"
    Public Const cNewMacroRefresh As String = "BExAnalyzer.xla!MenuRefreshPrecalc"
    Public Const cNewMacroCreateHeader As String = "BExAnalyzer.xla!CreateHeader"
    Public Const cNewMacroCreateFooter As String = "BExAnalyzer.xla!CreateFooter"
    Public Const cNewMacroPerformOlapCMD As String = "BExAnalyzer.xla!PerformOlapCommand"
    Public Const cNewMacroGetPid As String = "BExAnalyzer.xla!GetPid"
    Public Const cNewMacroConnected As String = "BExAnalyzer.xla!isConnected"

    Public Const cFileNamePrefix As String = "SAPBEXPREC" 'prefix for temporary BEx Analyzer Workbook
    Public Const cTempPathVariable As String = "TEMP" 'For environment variable of windows "TEMP"

    ''' <summary>
    ''' These are single-letter codes for the kinds of output that can be requested.
    ''' </summary>
    Class RequestedType
        Public Const cExcel As String = "E"
        Public Const cPDF As String = "P"
        Public Const cPostScript As String = "S"
        Public Const cAbort As String = "X"
    End Class

    '' Command prefix CMD_$ for all Commands
    Public Class Commands
        ''' <summary>
        ''' The OLAP command's Create matches CommandPrefix to skip the command's own row. The
        ''' processor matches "CMD_*" and the command types as literals instead.
        ''' </summary>
        Public Const CommandPrefix As String = "CMD_"
        Public Const CommandSetHeader As String = "SET_HEADER"
        Public Const CommandSetFooter As String = "SET_FOOTER"
        Public Const CommandPrint As String = "PRINT"
        Public Const CommandSave As String = "SAVE"
        ''' <summary>
        ''' Each parameter prefix ends in an underscore. That way it equals a parameter name once
        ''' Create strips only the trailing digits.
        ''' </summary>
        Public Const cHeaderLeft As String = "HEADER_LEFT_"
        Public Const cHeaderMiddle As String = "HEADER_MIDDLE_"
        Public Const cHeaderRight As String = "HEADER_RIGHT_"
        Public Const cFooterLeft As String = "FOOTER_LEFT_"
        Public Const cFooterMiddle As String = "FOOTER_MIDDLE_"
        Public Const cFooterRight As String = "FOOTER_RIGHT_"
        Public Const cPrinterName As String = "PRINTER_URL_"
        Public Const cFileName As String = "FILE_NAME_"
        ''' <summary>
        ''' "CMD" is the command type that the processor maps to the OLAP command.
        ''' </summary>
        Public Const cWebCmd As String = "CMD"
    End Class

End Class
