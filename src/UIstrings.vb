' Holds the user-interface texts of the SAF import and export screens in English, Estonian and
' Russian, and returns them by id with optional parameter substitution. LoadSAFStrings must run
' first. It sizes the module-level table from the enum and fills one row per id through Map_Str,
' which stores the English text and copies it into any language column left empty. SStr then picks
' the column that matches SAFServFunctions.SAFLang, falls back to English, and replaces the %s
' markers in order with the parameters it is given. Calling SStr before LoadSAFStrings fails
' because the table is not yet allocated.
Option Compare Text

Imports Mellaria.SAF.ServFunctions

Module UIStrings

''' <summary>
''' Rows are indexed by safStrings values and columns by language; only columns 3 (English), 4
''' (Estonian) and 5 (Russian) are written, all by Map_Str.
''' </summary>
Private strArray(,) As String

''' <summary>
''' Members take consecutive values starting at str_First = 0, so each id also serves as a row index
''' into strArray; str_First and str_Last are bounds that SStr rejects and never carry text.
''' </summary>
Enum safStrings
    ' Generic strings
    str_First = 0
    strXMLFileMask
    strXMLFileMaskREV
    strZipFileMask
    strXMLzFileMask
    strKMDFileMask
    strTSDFileMask
    strYes
    strNo
    msg_ImpSuccess
    msg_ImpError
    msg_ImpRecError
    msg_ImpCannotOpen
    msg_InvalidZipFile
    msg_InvalidMasterFile
    msg_InvalidShortcutMasterFile
    msg_ExSuccess
    msg_ExError
    msg_OverwriteFile
    msg_FolderNotFound
    str_ExpDataError

    ' COMMON IMPORT FORMS
    fmi_Caption
    fmi_lblImportInfo
    fmi_txImportInfo

    ' Common import controls
    str_cmdOK
    str_cmdCancel
    str_fraSelOptions
    str_optSelAll
    str_optSelMissing
    str_optSelExisting
    str_optSelCustom
    str_fraDocSelOptions
    str_Newer
    str_Same
    str_Older
    str_InXMLFile
    str_SaveDate
    str_RptFileDate
    str_UpdateDoc
    str_ImportNewTree
    str_Missing
    str_XMLParserMissing
    str_ErrXML
    err_KeyNotUnique

    str_cmdSaveToFile
    str_cmdClose
    str_msgEmptyReport
    str_msgEmptyScript
    str_msgDepStoreMissing
    str_msgCombinedInvoice

    str_Code
    str_DXCode
    str_Name

    str_bkpackerror
    str_OverwriteFile

    str_msgTaxRate_Comment
    str_msgCompanyRegNo

    str_c1150_Missing

    ''' <summary>
    ''' Must stay the final member, because LoadSAFStrings sizes the table up to it and SStr accepts
    ''' only ids below it; a new id goes above this line and also needs its own Map_Str call in
    ''' LoadSAFStrings, or its row stays unset.
    ''' </summary>
    str_Last
End Enum

Public Sub LoadSAFStrings()

    ' ReDim without Preserve discards any earlier table, so a repeated call rebuilds every row
    ' from the literals below.
    ReDim strArray(0 To safStrings.str_Last, 0 To 5)

    Dim str_Eng As String
    Dim str_Est As String
    Dim str_Rus As String
    Dim Sid As safStrings

    ' Common used strings and messages
    Sid = safStrings.strXMLFileMaskREV
    ' Each mask holds a description, then |, then a pattern, and each part has its own %s marker,
    ' so both markers need a parameter to be filled.
    str_Eng = "SAF Data Exchange File (*%s.rev.xml)|*%s.rev.xml"
    str_Est = "SAF andmevahetusfail (*%s.rev.xml)|*%s.rev.xml"
    ' Russian is left empty for every id here, so Map_Str stores the English text in the Russian
    ' column throughout.
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.strXMLFileMask
    ' SStr fills markers strictly in order, so a single parameter fills only the first one and the
    ' second marker is removed: "_x" gives SAF Data Exchange File (*_x.xml)|*.xml.
    str_Eng = "SAF Data Exchange File (*%s.xml)|*%s.xml"
    str_Est = "SAF andmevahetusfail (*%s.xml)|*%s.xml"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.strZipFileMask
    str_Eng = "SAF Data Exchange File (*%s.zip)|*%s.zip"
    str_Est = "SAF andmevahetusfail (*%s.zip)|*%s.zip"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.strXMLzFileMask
    ' Four markers, so filling both descriptions and both patterns takes the same suffix passed
    ' four times to SStr.
    str_Eng = "SAF Data Exchange File (*%s.xml;*%s.zip)|*%s.xml;*%s.zip"
    str_Est = "SAF andmevahetusfail (*%s.xml;*%s.zip)|*%s.xml;*%s.zip"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.strKMDFileMask
    str_Eng = "KMD INF File (*%s.csv)|*%s.csv"
    str_Est = "KMD INF andmed (*%s.csv)|*%s.csv"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.strTSDFileMask
    str_Eng = "TSD File (*%s.xml)|*%s.xml"
    str_Est = "TSD aruanne (*%s.xml)|*%s.xml"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.strYes
    str_Eng = "Yes"
    str_Est = "Jah"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.strNo
    str_Eng = "No"
    str_Est = "Ei"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.msg_ImpSuccess
    str_Eng = "Data imported successfully"
    str_Est = "Andmete import lõppes edukalt"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.msg_ImpError
    str_Eng = "Import error - aborted"
    str_Est = "Viga impordil - katkestatud"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.msg_ImpRecError
    str_Eng = "Record import errors"
    str_Est = "Vead kirjete impordil"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.msg_ImpCannotOpen
    ' The two markers take the two file names in parameter order.
    str_Eng = "Cannot open file %s or file %s."
    str_Est = "Ei saa avada faili %s või faili %s."
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.msg_InvalidZipFile
    str_Eng = "Invalid zip file."
    str_Est = "Vale zip fail."
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.msg_InvalidMasterFile
    str_Eng = "Invalid xml file format."
    ' Only the Estonian text carries extra vbCrLf-separated lines; splitting on %s in SStr leaves
    ' such line breaks untouched.
    str_Est = "Vigane xml failistruktuur." & vbCrLf & vbCrLf & "Andmete impordiks on vajalik valida andmepaketi" & vbCrLf & "ülemisel tasemel paiknev nn 'juhtfail'; paketi" & vbCrLf & "sees olevaid andmeid eraldi importida pole võimalik."
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.msg_InvalidShortcutMasterFile
    str_Eng = "Invalid xml file format. For this import data must be exported from Shortcuts(list) or from any single shortcut"
    str_Est = "Vigane xml failistruktuur. Andmed peavad olema eksporditud viidete loendist või üksikust viitest"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.msg_ExSuccess
    str_Eng = "Data exported successfully"
    str_Est = "Andmete eksport lõppes edukalt"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.msg_ExError
    str_Eng = "Export error - aborted"
    str_Est = "Viga ekspordil - katkestatud"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.msg_OverwriteFile
    str_Eng = "File already exists. Overwrite?"
    str_Est = "Selline fail on juba olemas, kas kirjutada üle?"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.msg_FolderNotFound
    str_Eng = "TSD persons folder not found"
    str_Est = "TSD isikute andmete kaust on vale"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.fmi_Caption
    str_Eng = " SAF Import"
    str_Est = " SAF Import"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.fmi_lblImportInfo
    str_Eng = "Import file contents:"
    str_Est = "Impordifaili sisu:"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.fmi_txImportInfo
    ' Parameters are the data type, then the record count; the vbCrLf stays between them after
    ' substitution.
    str_Eng = "Data type: %s" & vbCrLf & "Record count: %s"
    str_Est = "Andmetüüp: %s" & vbCrLf & "Kirjeid: %s"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_cmdOK
    str_Eng = "OK"
    str_Est = "OK"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_cmdCancel
    str_Eng = "Cancel"
    str_Est = "Katkesta"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_fraSelOptions
    str_Eng = "Selections"
    str_Est = "Valikud"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_optSelAll
    str_Eng = "Select All"
    str_Est = "Vali kõik"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_optSelMissing
    str_Eng = "Select Missing"
    str_Est = "Vali puuduvad"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_optSelExisting
    str_Eng = "Select Existing"
    str_Est = "Vali olemasolevad"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_optSelCustom
    str_Eng = "Custom"
    str_Est = "Käsitsi"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_fraDocSelOptions
    str_Eng = "Existing data"
    str_Est = "Olemasolevad andmed"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_Newer
    str_Eng = "Newer"
    str_Est = "Uuem"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_Same
    str_Eng = "Same"
    str_Est = "Sama"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_Older
    str_Eng = "Older"
    str_Est = "Vanem"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_InXMLFile
    str_Eng = "Imported"
    str_Est = "Impordil"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_SaveDate
    str_Eng = "SaveDate"
    str_Est = "Baasis"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_RptFileDate
    str_Eng = "RPT file date"
    str_Est = "RPT kuupäev"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_UpdateDoc
    str_Eng = "Repair documents after import"
    str_Est = "Dokumentide impordil käivita korrastus"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_ImportNewTree
    str_Eng = "Import as copy"
    str_Est = "Impordi koopiana"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_Missing
    str_Eng = "Missing"
    str_Est = "Puudub"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_XMLParserMissing
    str_Eng = "XML parser missing!"
    str_Est = "XML parser puudub!"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_ErrXML
    str_Eng = "Invalid XML structure"
    str_Est = "Vigane XMLi struktuur"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.err_KeyNotUnique
    str_Eng = "Imported data consist duplicated XML codes!"
    str_Est = "Imporditavad andmed sisaldavad mitte-unikaalseid XML koode!"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_cmdSaveToFile
    str_Eng = "Save to File..."
    str_Est = "Salvesta faili..."
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_cmdClose
    str_Eng = "Close"
    str_Est = "Sulge"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_msgEmptyReport
    str_Eng = "Exported report is empty!"
    str_Est = "Eksporditav trükis on tühi!"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_msgEmptyScript
    str_Eng = "Exported script is empty!"
    str_Est = "Eksporditav skript on tühi!"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_msgDepStoreMissing
    str_Eng = "Department or store missing on document:"
    str_Est = "Osakond või ladu puudub dokumendil:"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_msgCombinedInvoice
    str_Eng = "Document related with combined invoice!"
    str_Est = "Dokument kuulub koondarve juurde!"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_Code
    str_Eng = "Code"
    str_Est = "Kood"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_DXCode
    str_Eng = "Data exchange code"
    str_Est = "Andmevahetus kood"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_Name
    str_Eng = "Name"
    str_Est = "Nimi"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_bkpackerror
    str_Eng = "ZIP error:"
    str_Est = "Pakkimise viga:"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_OverwriteFile
    ' Same texts as msg_OverwriteFile but a separate row, so changing one does not change the
    ' other.
    str_Eng = "File already exists. Overwrite?"
    str_Est = "Selline fail on juba olemas, kas kirjutada üle?"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_msgTaxRate_Comment
    str_Eng = "Tax Rate Must Be Filled!"
    str_Est = "Maksumäär peab olema täidetud!"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_msgCompanyRegNo
    str_Eng = "Company Register Must Be Filled!"
    str_Est = "Registri- või isikukood peab olema täidetud!"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

    Sid = safStrings.str_c1150_Missing
    str_Eng = "Income Tax TSD Type missing!"
    str_Est = "Tulumaksu TSD miinimumi liik puudub!"
    str_Rus = ""

    Map_Str(Sid, str_Eng, str_Est, str_Rus)

End Sub

''' <summary>
''' Looks up the text for sID in the current language and substitutes Params into its %s markers,
''' returning an empty string for ids outside the enum's inner range.
''' </summary>
Public Function SStr(sID As safStrings, ParamArray Params() As Object) As String

Dim retval As String
Dim i As Integer
Dim ps() As String
Dim iLast As Integer

retval = ""

' Both bounds are exclusive, so str_First, str_Last and any value outside the enum return an empty
' string without reading strArray.
If sID > safStrings.str_First And sID < safStrings.str_Last Then

    ' SAFLang values 3, 4 and 5 select the English, Estonian and Russian columns filled by
    ' Map_Str; any other value skips this step and leaves retval empty for the fallback below.
    If SAFServFunctions.SAFLang >= 3 And SAFServFunctions.SAFLang <= 5 Then retval = strArray(sID, SAFServFunctions.SAFLang)

    ' Falls back to the English column, which also covers an id whose selected column is empty.
    If Len(retval) = 0 Then retval = strArray(sID, 3)

    ' With no parameters the ParamArray has UBound -1, so the text is returned with its %s markers
    ' intact.
    If UBound(Params) >= 0 Then
        ' vbTextCompare makes the split case-insensitive, so %S also counts as a marker; n markers
        ' yield n + 1 pieces.
        ps = Split(retval, "%s", , vbTextCompare)
        retval = ""
        iLast = UBound(Params)
        ' iLast is the larger of the last piece index and the last parameter index, so neither
        ' list is cut short.
        If UBound(ps) > iLast Then iLast = UBound(ps)
        ' Each pass appends piece i, then parameter i. For "Cannot open file %s or file %s." with
        ' a.xml and b.zip there are three pieces and iLast is 2, giving Cannot open file a.xml or
        ' file b.zip. Surplus parameters are appended at the end, and a marker with no parameter
        ' simply disappears.
        For i = 0 To iLast
            If i <= UBound(ps) Then retval = retval & ps(i)
            ' Convert.ToString turns a parameter of any type into text and turns Nothing into an
            ' empty string.
            If i <= UBound(Params) Then retval = retval & Convert.ToString(Params(i))
        Next i
    End If
Else
    retval = ""
End If
SStr = retval

End Function

''' <summary>
''' Writes one row of strArray from the three language texts; the ByRef arguments are only read,
''' never changed.
''' </summary>
Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")

strArray(sID, 3) = s_Eng

    ' An empty Estonian or Russian text is replaced by the English one, so the fallback to column
    ' 3 in SStr is only reached for rows that were never mapped or whose English text is empty.
    strArray(sID, 4) = IIf(Len(s_Est) > 0, s_Est, s_Eng)
    strArray(sID, 5) = IIf(Len(s_Rus) > 0, s_Rus, s_Eng)

End Sub

End Module
