' Plain stand-in for the Word interop library's enumerations (Microsoft's published values), written from the program's callers.
Namespace Microsoft.Office.Interop.Word

    Public Enum WdBorderType
        wdBorderTop = -1
    End Enum

    Public Enum WdBrowseTarget
        wdBrowsePage = 1
    End Enum

    Public Enum WdColor
        wdColorAutomatic = -16777216
    End Enum

    Public Enum WdColorIndex
        wdAuto = 0
    End Enum

    Public Enum WdDeletedTextMark
        wdDeletedTextMarkHidden = 0
    End Enum

    Public Enum WdDocPartInsertOptions
        wdInsertPage = 2
    End Enum

    Public Enum WdFieldType
        wdFieldIndexEntry = 4
        wdFieldTitle = 15
    End Enum

    Public Enum WdHeaderFooterIndex
        wdHeaderFooterPrimary = 1
    End Enum

    Public Enum WdIndexFilter
        wdIndexFilterAiueo = 1
    End Enum

    Public Enum WdIndexFormat
        wdIndexClassic = 1
    End Enum

    Public Enum WdInformation
        wdActiveEndPageNumber = 3
    End Enum

    Public Enum WdInlineShapeType
        wdInlineShapePicture = 3
    End Enum

    Public Enum WdInsertedTextMark
        wdInsertedTextMarkNone = 0
    End Enum

    Public Enum WdLanguageID
        wdJapanese = 1041
    End Enum

    Public Enum WdLineStyle
        wdLineStyleNone = 0
    End Enum

    Public Enum WdListType
        wdListBullet = 2
    End Enum

    Public Enum WdMailMergeActiveRecord
        wdLastRecord = -5
        wdFirstDataSourceRecord = -6
        wdNextDataSourceRecord = -8
    End Enum

    Public Enum WdMailMergeMainDocType
        wdNotAMergeDocument = -1
        wdFormLetters = 0
    End Enum

    Public Enum WdParagraphAlignment
        wdAlignParagraphCenter = 1
        wdAlignParagraphJustify = 3
    End Enum

    Public Enum WdProtectionType
        wdNoProtection = -1
        wdAllowOnlyFormFields = 2
        wdAllowOnlyReading = 3
    End Enum

    Public Enum WdRevisedPropertiesMark
        wdRevisedPropertiesMarkNone = 0
    End Enum

    Public Enum WdRevisionsBalloonMargin
        wdLeftMargin = 0
    End Enum

    Public Enum WdRevisionsMarkup
        wdRevisionsMarkupNone = 0
    End Enum

    Public Enum WdRevisionsMode
        wdBalloonRevisions = 0
    End Enum

    Public Enum WdRevisionsView
        wdRevisionsViewFinal = 0
    End Enum

    Public Enum WdRevisionType
        wdRevisionInsert = 1
        wdRevisionDelete = 2
        wdRevisionProperty = 3
        wdRevisionParagraphProperty = 10
    End Enum

    Public Enum WdTabLeader
        wdTabLeaderDots = 1
    End Enum

    Public Enum WdUnderline
        wdUnderlineNone = 0
        wdUnderlineSingle = 1
        wdUnderlineWavy = 11
    End Enum

    Public Enum WdViewType
        wdPrintView = 3
    End Enum

    Public Enum WdWordDialog
        wdDialogEditFind = 112
        wdDialogMailMergeRecipients = 1308
    End Enum

End Namespace
