' Stand-in for the type libraries of the Solid Edge CAD system and its Revision Manager
' (SolidEdgeFramework, SolidEdgeFrameworkSupport, SolidEdgeDraft, SolidEdgeConstants,
' RevisionManager), which are not to be had here. It declares, like a COM type library, only the
' interfaces, members and enums that clsSolidEdge and clsSolidEdge_RevMan use, written from those
' calls. Nothing implements them: on Windows the real type libraries take their place.

Namespace SolidEdgeFramework

    Public Interface Application
        Property DisplayAlerts As Boolean
        Property DisplayFullScreen As Boolean
        Property Interactive As Boolean
        Property Visible As Boolean
        ReadOnly Property ActiveDocument As Object
        ReadOnly Property ActiveDocumentType As SolidEdgeConstants.DocumentTypeConstants
        Sub StartCommand(ByVal CommandID As SolidEdgeConstants.SolidEdgeCommandConstants)
        Sub Quit()
    End Interface

End Namespace

Namespace SolidEdgeFrameworkSupport

    Public Interface TextBox
    End Interface

End Namespace

Namespace SolidEdgeDraft

    Public Interface DraftDocument
        ReadOnly Property Parent As SolidEdgeFramework.Application
        ReadOnly Property Sections As Sections
        ReadOnly Property Sheets As Sheets
        ReadOnly Property ActiveSheet As Sheet
        Sub PrintOut(Optional ByVal Printer As String = Nothing, Optional ByVal NumberOfCopies As Integer = 1,
                     Optional ByVal Orientation As Integer = 1, Optional ByVal PaperSize As Object = Nothing,
                     Optional ByVal Scale As Double = 1, Optional ByVal PrintToFile As Boolean = False,
                     Optional ByVal OutputFileName As Object = Nothing,
                     Optional ByVal PrintRange As SolidEdgeConstants.PrintRangeConstants = SolidEdgeConstants.PrintRangeConstants.seSheetCurrent,
                     Optional ByVal Sheets As String = Nothing, Optional ByVal ColorAsBlack As Boolean = False,
                     Optional ByVal Collate As Boolean = False)
    End Interface

    Public Interface Sections
        ReadOnly Property Item(ByVal Index As Integer) As Section
        ReadOnly Property WorkingSection As Section
        ReadOnly Property BackgroundSection As Section
    End Interface

    Public Interface Section
        ReadOnly Property Sheets As Sheets
    End Interface

    Public Interface Sheets
        ReadOnly Property Count As Integer
        ReadOnly Property Item(ByVal Index As Integer) As Sheet
    End Interface

    Public Interface Sheet
        Sub Activate()
    End Interface

End Namespace

Namespace SolidEdgeConstants

    Public Enum DocumentTypeConstants
        igDraftDocument
    End Enum

    Public Enum PrintRangeConstants
        seSheetCurrent
        seSelectedSheets
    End Enum

    Public Enum SolidEdgeCommandConstants
        seCmdFullScreen
    End Enum

End Namespace

Namespace RevisionManager

    Public Interface Application
        ' Integers as COM passes them: 0 is False, -1 is True.
        Property DisplayAlerts As Integer
        Property Visible As Integer
        Function Open(ByVal FileName As String) As Object
        Sub Quit()
    End Interface

    Public Interface Document
        ReadOnly Property FullName As String
        ReadOnly Property Occurrences As Integer
        ReadOnly Property LinkedDocuments(ByVal LinkType As Integer) As Object
    End Interface

    Public Interface LinkedDocuments
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal Index As Integer) As Object
    End Interface

End Namespace
