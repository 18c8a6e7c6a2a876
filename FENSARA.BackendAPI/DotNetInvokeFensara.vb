Imports System.Text
Imports System.Runtime.InteropServices


''' <summary>
''' The native imports and the wrappers are Shared, so an instance is only needed for the PATH
''' change its constructor makes. Callers can construct it once and then use the shared methods
''' directly through the class name.
''' </summary>
Public Class DotNetInvokeFensara

    ''' <summary>
    ''' Prepends FensaraXdPath to the PATH of this process, so the loader can find the native
    ''' library when the first wrapper call resolves an import. DllImport binds lazily, so this
    ''' needs to run before that first call whenever the library is not already on the search path.
    ''' Each construction prepends the directory again.
    ''' </summary>
    Public Sub New(ByVal FensaraXdPath As String)

        ' With FensaraXdPath = D and PATH = P the new value is "D;P", so D is searched before
        ' every existing entry. If PATH is unset, concatenation with Nothing gives "D;".
        Dim path As String = FensaraXdPath + ";" + Environment.GetEnvironmentVariable("path")
        ' EnvironmentVariableTarget.Process limits the change to this process and the children it
        ' starts afterwards; the machine and user values stay as they were.
        Environment.SetEnvironmentVariable("path", path, EnvironmentVariableTarget.Process)

    End Sub

#Region "FENSARA Backend API Core build"
    'Backend Interface 
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function IsBackendReady() As Byte
    End Function
    ''' <summary>
    ''' IsBackendReady and IsXDriven return a single byte rather than a Boolean; their wrappers map
    ''' any nonzero byte to True.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function IsXDriven() As Byte
    End Function
    ''' <summary>
    ''' Strings cross this boundary as IntPtr rather than String, so the encoding is chosen by
    ''' StringToEncodePtr and EncodePtrToString and not by the default P/Invoke marshaller. Every
    ''' import here uses the cdecl calling convention.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function StartFensara(ByVal commandline As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Sub StopFensara()
    End Sub
    ''' <summary>
    ''' Submit, QueueCommandPart and PostFensaraOutput take a byte count next to the pointer. Their
    ''' wrappers fill it from localeStringLength, the encoded length without the terminator.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function Submit(ByVal command As IntPtr, ByVal length As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function QueueCommandPart(ByVal line As IntPtr, ByVal length As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function PostFensaraOutput(ByVal text As IntPtr, ByVal length As Integer) As Integer
    End Function
    ''' <summary>
    ''' Each ByRef errLevel is marshalled as a pointer to a 32-bit integer that the backend writes.
    ''' The variable count is unsigned here, while GetRowCount returns a signed Integer.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableCount(ByRef errLevel As Integer) As UInteger
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetRowCount(ByRef errLevel As Integer) As Integer
    End Function
    ''' <summary>
    ''' Name, label and format come back as pointers to null-terminated bytes in the backend's
    ''' encoding, and the wrappers decode them with the one-argument EncodePtrToString.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableName(ByVal index As Integer, ByRef errLevel As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableLabel(ByVal index As Integer, ByRef errLevel As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableType(ByVal index As Integer, ByRef errLevel As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableFormat(ByVal index As Integer, ByRef errLevel As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableMeasurementLevel(ByVal index As Integer, ByRef errLevel As Integer) As Integer
    End Function
    ''' <summary>
    ''' XPath dictionaries are named by an encoded handle string. EvaluateXPath returns a list
    ''' handle that the wrapper reads and then releases with RemoveStringList.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function CreateXPathDictionary(ByVal handle As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function RemoveXPathHandle(ByVal handle As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function EvaluateXPath(ByVal handle As IntPtr, ByVal context As IntPtr, ByVal expression As IntPtr, ByRef errLevel As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' GetStringListLength, GetStringFromList and RemoveStringList form the accessor set for every
    ''' list handle in this class: XPath results, the handle list, split variable names, multiple
    ''' response set names and the element variables of a set.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetStringListLength(ByVal listHandle As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetStringFromList(ByVal listHandle As IntPtr, ByVal index As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Sub RemoveStringList(ByVal listHandle As IntPtr)
    End Sub

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetXmlUtf16(ByVal handle As IntPtr, ByRef errLevel As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetHandleList(ByRef errLevel As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' GetNumericValue writes its value and missing flag through ByRef pointers and returns a
    ''' status. GetStringValue instead writes into a buffer that the caller allocates and sizes with
    ''' bufferLength.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetNumericValue(ByVal varIndex As UInteger, ByRef result As Double, ByRef isMissing As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetStringValue(ByVal varIndex As UInteger, ByVal result As IntPtr, ByVal bufferLength As Integer, ByRef isMissing As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function NextCase() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function RemoveCaseCursor() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableFormatType(ByVal varIndex As Integer, ByRef formatType As Integer, ByRef formatWidth As Integer, ByRef formatDecimal As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetCursorPosition(ByRef curPos As Integer) As Integer
    End Function
    ''' <summary>
    ''' MakeCaseCursor takes its access type as an encoded string. The parameterless wrapper
    ''' supplies "R", and the overload lets the caller pass another string.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function MakeCaseCursor(ByVal accessType As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' The string variant fills three buffers owned by the caller, while the numeric variant writes
    ''' three doubles through ByRef pointers. Both report missingFormat through a ByRef integer.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarCMissingValues(ByVal index As Integer, ByRef missingFormat As Integer, ByVal v1 As IntPtr, ByVal v2 As IntPtr, ByVal v3 As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarNMissingValues(ByVal index As Integer, ByRef missingFormat As Integer, ByRef v1 As Double, ByRef v2 As Double, ByRef v3 As Double) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function HasCursor(ByRef hasCur As Integer) As Integer
    End Function

    ''' <summary>
    ''' A VB Boolean parameter without a MarshalAs attribute is marshalled as a four-byte Win32
    ''' BOOL. So isSplit here and in the imports below reaches native code as a zero or nonzero
    ''' 32-bit value.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function StartPivotTable(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, ByVal isSplit As Boolean) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function HidePivotTableTitle(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, ByVal isSplit As Boolean) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function PivotTableCaption(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, ByVal isSplit As Boolean, ByVal caption As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function MinDataColumnWidth(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, ByVal isSplit As Boolean, ByVal nMinInPoints As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function MaxDataColumnWidth(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, ByVal isSplit As Boolean, ByVal nMaxInPoints As Integer) As Integer
    End Function
    ''' <summary>
    ''' Every pivot-table import after StartPivotTable takes the same leading outline, title,
    ''' templateName and isSplit arguments. The dimension-level calls add dimName, place, position,
    ''' hideName and hideLabels in that order.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddDimension(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, ByVal isSplit As Boolean, ByVal dimName As IntPtr, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean) As Integer
    End Function

    ''' <summary>
    ''' The SetFormatSpec imports take no strings. Those with varIndex receive a signed variable
    ''' index, and the rest take no arguments at all.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecCoefficient() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecCoefficientSE() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecCoefficientVar() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecCorrelation() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecGeneralStat() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecMean(ByVal varIndex As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecCount() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecPercent() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecPercentNoSign() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecProportion() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecSignificance() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecResidual() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecVariable(ByVal varIndex As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecStdDev(ByVal varIndex As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecDifference(ByVal varIndex As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetFormatSpecSum(ByVal varIndex As Integer) As Integer
    End Function

    ''' <summary>
    ''' The category imports share the dimension argument list and differ only in the trailing
    ''' value. It can be a Double, an encoded string, an Integer, or an Integer paired with a Double
    ''' or a string.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddNumberCategory(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr,
                ByVal isSplit As Boolean, ByVal dimName As IntPtr, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean,
                ByVal hideLabels As Boolean, ByVal category As Double) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddStringCategory(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr,
                ByVal isSplit As Boolean, ByVal dimName As IntPtr, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean,
                ByVal hideLabels As Boolean, ByVal category As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddVarNameCategory(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr,
                ByVal isSplit As Boolean, ByVal dimName As IntPtr, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean,
                ByVal hideLabels As Boolean, ByVal category As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddVarValueDoubleCategory(ByVal outLine As IntPtr, ByVal title As IntPtr, _
                ByVal templateName As IntPtr, ByVal isSplit As Boolean, ByVal dimName As IntPtr, ByVal place As Integer, _
                ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal category As Integer, ByVal d As Double) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddVarValueStringCategory(ByVal outLine As IntPtr, ByVal title As IntPtr, _
                   ByVal templateName As IntPtr, ByVal isSplit As Boolean, ByVal dimName As IntPtr, ByVal place As Integer, _
                ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal category As Integer, ByVal ch As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The cell setters mirror the category imports argument for argument, with cellVal in the
    ''' place of category.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetNumberCell(ByVal outLine As IntPtr, ByVal title As IntPtr, _
                ByVal templateName As IntPtr, ByVal isSplit As Boolean, ByVal dimName As IntPtr, ByVal place As Integer, _
                ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal cellVal As Double) As Integer
    End Function

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetStringCell(ByVal outLine As IntPtr, ByVal title As IntPtr, _
                ByVal templateName As IntPtr, ByVal isSplit As Boolean, ByVal dimName As IntPtr, ByVal place As Integer, _
                ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal cellVal As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarNameCell(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, _
                ByVal isSplit As Boolean, ByVal dimName As IntPtr, ByVal place As Integer, ByVal position As Integer, _
                ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal cellVal As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarValueDoubleCell(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, _
                ByVal isSplit As Boolean, ByVal dimName As IntPtr, ByVal place As Integer, ByVal position As Integer, _
                ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal cellVal As Integer, ByVal d As Double) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarValueStringCell(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, _
                ByVal isSplit As Boolean, ByVal dimName As IntPtr, ByVal place As Integer, ByVal position As Integer, _
                ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal cellVal As Integer, ByVal ch As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddCellFootnotes(ByVal outLine As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, _
                ByVal isSplit As Boolean, ByVal dimName As IntPtr, ByVal place As Integer, ByVal position As Integer, _
                ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal footnotes As IntPtr) As Integer
    End Function

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddTextBlock(ByVal outLine As IntPtr, ByVal name As IntPtr, ByVal line As IntPtr, ByVal nSkip As Integer) As Integer
    End Function

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function StartProcedure(ByVal procName As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SplitChange(ByVal procName As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function EndProcedure() As Integer
    End Function

    ''' <summary>
    ''' varName is a managed IntPtr array, marshalled as a native array of pointers. Each element
    ''' has to point to an encoded, null-terminated name that stays allocated until the call
    ''' returns.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarNameAndType(ByVal varName() As IntPtr, ByVal varType() As Integer, ByVal numOfVar As UInteger) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarLabel(ByVal varName As IntPtr, ByVal varLabel As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarCValueLabel(ByVal varName As IntPtr, ByVal value As IntPtr, ByVal label As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarNValueLabel(ByVal varName As IntPtr, ByVal value As Double, ByVal label As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarCMissingValues(ByVal varName As IntPtr, ByVal missingFormat As Integer, ByVal missingVal1 As IntPtr,
                                                                       ByVal missingVal2 As IntPtr, ByVal missingVal3 As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarNMissingValues(ByVal varName As IntPtr, ByVal missingFormat As Integer, ByVal missingVal1 As Double,
                                                                       ByVal missingVal2 As Double, ByVal missingVal3 As Double) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarMeasureLevel(ByVal varName As IntPtr, ByVal measureLevel As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarAlignment(ByVal varName As IntPtr, ByVal alignment As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarFormat(ByVal varName As IntPtr, ByVal writeType As Integer, ByVal writeWid As Integer, _
                                                                   ByVal writeDec As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function CommitHeader() As Integer
    End Function
    ''' <summary>
    ''' SetValueChar receives a byte length beside the value pointer. The wrapper passes the encoded
    ''' length of the value, not that of the variable name.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetValueChar(ByVal varName As IntPtr, ByVal value As IntPtr, ByVal length As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetValueNumeric(ByVal varName As IntPtr, ByVal value As Double) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function CommitCaseRecord() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function CommitNewCase() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function EndChanges() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function IsEndSplit(ByRef endSplit As Integer) As Integer
    End Function

    ''' <summary>
    ''' GetVarAttributeNames and GetVarAttributes return a native array of string pointers through a
    ''' ByRef IntPtr and its element count through a ByRef Integer. FreeAttributeNames and
    ''' FreeAttributes release those arrays using that same count.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarAttributeNames(ByVal index As Integer, ByRef name As IntPtr, ByRef numOfNames As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function FreeAttributeNames(ByVal name As IntPtr, ByVal numOfNames As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarAttributes(ByVal index As Integer, ByVal attrName As IntPtr, ByRef attr As IntPtr, ByRef numOfAttr As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function FreeAttributes(ByVal attr As IntPtr, ByVal numofAttr As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarAttributes(ByVal varName As IntPtr, ByVal attrName As IntPtr, ByVal value As IntPtr, ByVal index As Integer) As Integer
    End Function

    'PROCDS
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetRowCountInProcDS(ByRef errCode As Integer) As Integer
    End Function
    ''' <summary>
    ''' The InProcDS imports mirror the unsuffixed getters above with the same argument shapes. The
    ''' private helpers choose between the two families through a Mode value.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableCountInProcDS(ByRef errCode As Integer) As UInteger
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableFormatInProcDS(ByVal index As Integer, ByRef errCode As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableLabelInProcDS(ByVal index As Integer, ByRef errCode As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableMeasurementLevelInProcDS(ByVal index As Integer, ByRef errCode As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableNameInProcDS(ByVal index As Integer, ByRef errCode As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableTypeInProcDS(ByVal index As Integer, ByRef errCode As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarAttributeNamesInProcDS(ByVal index As Integer, ByRef name As IntPtr, ByRef numOfNames As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarAttributesInProcDS(ByVal index As Integer, ByVal attrName As IntPtr, ByRef attr As IntPtr, ByRef numOfAttr As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarCMissingValuesInProcDS(ByVal index As Integer, ByRef missingFormat As Integer, ByVal v1 As IntPtr, ByVal v2 As IntPtr, ByVal v3 As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarNMissingValuesInProcDS(ByVal index As Integer, ByRef missingFormat As Integer, ByRef v1 As Double, ByRef v2 As Double, ByRef v3 As Double) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVariableFormatTypeInProcDS(ByVal varIndex As Integer, ByRef formatType As Integer, ByRef formatWidth As Integer, ByRef formatDecimal As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function HasProcedure() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetWeightVar(ByRef errLevel As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetFENSARALowHigh(ByRef low As Double, ByRef high As Double) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function ResetDataPass() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AllocNewVarsBuffer(ByVal size As UInteger) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetOneVarNameAndType(ByVal varName As IntPtr, ByVal varType As Integer) As Integer
    End Function
    ''' <summary>
    ''' GetNValueLabels returns a packed array of eight-byte doubles and a parallel array of label
    ''' pointers; FreeNValueLabels takes both pointers and the count. GetCValueLabels and
    ''' FreeCValueLabels follow the same pattern, with string pointers for the values.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetNValueLabels(ByVal index As Integer, ByRef values As IntPtr, ByRef labels As IntPtr, ByRef numOfValueLabels As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function FreeNValueLabels(ByVal values As IntPtr, ByVal labels As IntPtr, ByVal numOfValueLabels As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetCValueLabels(ByVal index As Integer, ByRef values As IntPtr, ByRef labels As IntPtr, ByRef numOfValueLabels As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function FreeCValueLabels(ByVal values As IntPtr, ByVal labels As IntPtr, ByVal numOfValueLabels As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetSystemMissingValue(ByRef sysMissing As Double) As Integer
    End Function


#End Region

#Region "Reading & Writing API Data Step functions"

    ''' <summary>
    ''' The data step imports below name a dataset with an encoded string on every call rather than
    ''' holding a handle to it.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function StartDataStep() As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function EndDataStep() As Integer
    End Function

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function CreateDataset(ByVal name As IntPtr, ByVal isEmpty As Boolean) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetDatasetName(ByVal oldName As IntPtr, ByVal newName As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' GetNewDatasetName writes into a buffer owned by the caller. Its wrapper supplies a
    ''' zero-filled 16-byte one.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetNewDatasetName(ByVal aname As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetActive(ByRef errCode As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetActive(ByVal name As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function CopyDataset(ByVal oriDs As IntPtr, ByVal desDs As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' FreeStringArray and FreeDoubleArray release arrays returned by the InDS value-label getters
    ''' and by the two dataset list getters, using the element count from the same call.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function FreeStringArray(ByVal array As IntPtr, ByVal length As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function FreeDoubleArray(ByVal array As IntPtr, ByVal length As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetFensaraDatasets(ByRef nameList As IntPtr, ByRef length As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetDatastepDatasets(ByRef nameList As IntPtr, ByRef length As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function CloseDataset(ByVal name As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function InsertVariable(ByVal dsName As IntPtr, ByVal index As Integer, ByVal varName As IntPtr, ByVal varType As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function DeleteVariable(ByVal dsName As IntPtr, ByVal index As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarCountInDS(ByVal dsName As IntPtr, ByRef errCode As Integer) As UInteger
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarNameInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByRef errCode As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarNameInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal varName As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarLabelInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByRef errCode As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarLabelInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal varLabel As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarTypeInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByRef errCode As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarTypeInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal varType As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarFormatInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByRef errCode As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarFormatInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal formatType As Integer, ByVal formatWidth As Integer, ByVal formatDecimal As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarAlignmentInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByRef errCode As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarAlignmentInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal varAlignment As Integer) As Integer
    End Function
    ''' <summary>
    ''' In this family the measurement level is passed and returned as an encoded string.
    ''' GetVariableMeasurementLevel and its InProcDS form return an Integer instead.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarMeasurementLevelInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByRef errCode As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarMeasurementLevelInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal varMeasure As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarNMissingValuesInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByRef missingFormat As Integer, ByRef v1 As Double, ByRef v2 As Double, ByRef v3 As Double) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarCMissingValuesInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByRef missingFormat As Integer, ByVal v1 As IntPtr, ByVal v2 As IntPtr, ByVal v3 As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarNMissingValuesInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal missingFormat As Integer, ByVal missingVal1 As Double, ByVal missingVal2 As Double, ByVal missingVal3 As Double) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarCMissingValuesInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal missingFormat As Integer, ByVal missingVal1 As IntPtr, ByVal missingVal2 As IntPtr, ByVal missingVal3 As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarAttributesNameInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByRef name As IntPtr, ByRef numOfNames As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarAttributesInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal attName As IntPtr, ByRef values As IntPtr, ByRef numOfValues As Integer) As Integer
    End Function
    ''' <summary>
    ''' The attribute values go as a managed IntPtr array plus its length, marshalled like the name
    ''' array of SetVarNameAndType.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarAttributesInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal attName As IntPtr, ByVal attributes() As IntPtr, ByVal numOfAttrs As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function DelVarAttributesInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal attrName As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarNValueLabelInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByRef values As IntPtr, ByRef labels As IntPtr, ByRef num As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarCValueLabelInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByRef values As IntPtr, ByRef labels As IntPtr, ByRef num As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarNValueLabelInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal value As Double, ByVal label As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarCValueLabelInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal value As IntPtr, ByVal label As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function DelVarValueLabelInDS(ByVal dsName As IntPtr, ByVal index As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function DelVarNValueLabelInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal delValue As Double) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function DelVarCValueLabelInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal delValue As IntPtr) As Integer
    End Function

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function InsertCase(ByVal dsName As IntPtr, ByVal rowIndex As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function DeleteCase(ByVal dsName As IntPtr, ByVal rowIndex As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetCaseCountInDS(ByVal dsName As IntPtr, ByRef errCode As Integer) As Integer
    End Function
    ''' <summary>
    ''' GetNCellValue returns the double itself and reports missing state and errors through ByRef
    ''' integers. GetCCellValue returns a string pointer in the same slot.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetNCellValue(ByVal dsName As IntPtr, ByVal rowIndex As Integer, ByVal colIndex As Integer, ByRef isMissing As Integer, ByRef errCode As Integer) As Double
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetCCellValue(ByVal dsName As IntPtr, ByVal rowIndex As Integer, ByVal colIndex As Integer, ByRef isMissing As Integer, ByRef errCode As Integer) As IntPtr
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetNCellValue(ByVal dsName As IntPtr, ByVal rowIndex As Integer, ByVal colIndex As Integer, ByVal value As Double) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetCCellValue(ByVal dsName As IntPtr, ByVal rowIndex As Integer, ByVal colIndex As Integer, ByVal value As IntPtr) As Integer
    End Function

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetSplitVariableNames(ByRef errCode As Integer) As IntPtr
    End Function


    ''' <summary>
    ''' IsUTF8mode is queried on every string conversion in both directions to choose between UTF-8
    ''' and FensaraEncoding.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function IsUTF8mode() As Integer
    End Function
    ''' <summary>
    ''' SetXDriveMode is also called inside StartFensaraManaged after a start that returns 0.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetXDriveMode(ByVal mode As Integer) As Integer
    End Function

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetDataFileAttributes(ByVal attrName As IntPtr, ByRef attr As IntPtr, ByRef numOfAttr As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetDataFileAttributeNames(ByRef name As IntPtr, ByRef numOfNames As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetDataFileAttributesInProcDS(ByVal attrName As IntPtr, ByRef attr As IntPtr, ByRef numOfAttr As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetDataFileAttributeNamesInProcDS(ByRef name As IntPtr, ByRef numOfNames As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetMultiResponseSetNames(ByRef errLevel As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' The multiple response set getters are Subs, so every output, errLevel included, comes back
    ''' through ByRef parameters. The label and counted value arrive as string pointers, and the
    ''' element variable names as a list handle.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Sub GetMultiResponseSet(ByVal mrsetName As IntPtr, ByRef mrsetLabel As IntPtr, ByRef mrsetCodeAs As Integer, _
                                    ByRef mrsetCountedValue As IntPtr, ByRef mrsetDataType As Integer, ByRef elemVarNames As IntPtr, ByRef errLevel As Integer)
    End Sub

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetMultiResponseSetNamesInProcDS(ByRef errLevel As Integer) As IntPtr
    End Function

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Sub GetMultiResponseSetInProcDS(ByVal mrsetName As IntPtr, ByRef mrsetLabel As IntPtr, ByRef mrsetCodeAs As Integer, _
                                    ByRef mrsetCountedValue As IntPtr, ByRef mrsetDataType As Integer, ByRef elemVarNames As IntPtr, ByRef errLevel As Integer)
    End Sub

    ''' <summary>
    ''' Only GetMultiResponseSetAll calls FreeString, once for the label and once for the counted
    ''' value of a set.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Sub FreeString(ByVal str As IntPtr)
    End Sub

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetDataFileAttributeNamesInDS(ByVal dsName As IntPtr, ByRef name As IntPtr, ByRef numOfNames As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetDataFileAttributesInDS(ByVal dsName As IntPtr, ByVal attrName As IntPtr, ByRef attr As IntPtr, ByRef numOfAttr As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetMultiResponseSetNamesInDS(ByVal dsName As IntPtr, ByRef errLevel As Integer) As IntPtr
    End Function

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Sub GetMultiResponseSetInDS(ByVal dsName As IntPtr, ByVal mrsetName As IntPtr, ByRef mrsetLabel As IntPtr, ByRef mrsetCodeAs As Integer, _
                                    ByRef mrsetCountedValue As IntPtr, ByRef mrsetDataType As Integer, ByRef elemVarNames As IntPtr, ByRef errLevel As Integer)
    End Sub

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetDataFileAttributesInDS(ByVal dsName As IntPtr, ByVal attrName As IntPtr, ByVal attributes() As IntPtr, ByVal length As Integer) As Integer
    End Function
    ''' <summary>
    ''' SetMultiResponseSetInDS has no return value; its status arrives in errLevel, and the wrapper
    ''' returns that as its result.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Sub SetMultiResponseSetInDS(ByVal dsName As IntPtr, ByVal mrsetName As IntPtr, ByVal mrsetLabel As IntPtr, ByVal mrsetCodeAs As Integer, ByVal mrsetCountedValue As IntPtr, ByVal elemVarNames() As IntPtr, _
                                                                ByVal numOfVars As Integer, ByRef errLevel As Integer)
    End Sub
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function DelDataFileAttributesInDS(ByVal dsName As IntPtr, ByVal attrName As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function DelMultiResponseSetInDS(ByVal dsName As IntPtr, ByVal mrsetName As IntPtr) As Integer
    End Function

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function GetVarColumnWidthInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByRef errLevel As Integer) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SetVarColumnWidthInDS(ByVal dsName As IntPtr, ByVal index As Integer, ByVal width As Integer) As Integer
    End Function

    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function SaveFileInDS(ByVal dsName As IntPtr, ByVal savePath As IntPtr, ByVal compressed As Boolean) As Integer
    End Function
#End Region

#Region "Reading & Writing API Footnotes functions"
    ' Adding footnotes
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddProcFootnotes(ByVal footnotes As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' AddOutlineFootnotes and AddTitleFootnotes take footnotes before isSplit. AddDimFootnotes and
    ''' AddCategoryFootnotes use the pivot-table dimension order with footnotes last, and the
    ''' wrappers keep each native order.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddOutlineFootnotes(ByVal outline As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, ByVal footnotes As IntPtr, ByVal isSplit As Boolean) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddTitleFootnotes(ByVal outline As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, ByVal footnotes As IntPtr, ByVal isSplit As Boolean) As Integer
    End Function
    ''' <summary>
    ''' place, position, hideName and hideLabels have no ByVal keyword, but that is the VB.NET
    ''' default, so they are still passed by value.
    ''' </summary>
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddDimFootnotes(ByVal outline As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, ByVal isSplit As Boolean, ByVal dimName As IntPtr, place As Integer, position As Integer, hideName As Boolean, hideLabels As Boolean, ByVal footnotes As IntPtr) As Integer
    End Function
    <DllImport("spssxd.dll", CallingConvention:=CallingConvention.Cdecl)> Private Shared Function AddCategoryFootnotes(ByVal outline As IntPtr, ByVal title As IntPtr, ByVal templateName As IntPtr, ByVal isSplit As Boolean, ByVal dimName As IntPtr, place As Integer, position As Integer, hideName As Boolean, hideLabels As Boolean, ByVal footnotes As IntPtr) As Integer
    End Function

#End Region

#Region "Type variable definition"
    ''' <summary>
    ''' Used for every conversion in both directions whenever IsUTF8mode reports zero. SetEncoding
    ''' replaces it, and it keeps its value for the life of the process, across backend stops and
    ''' starts.
    ''' </summary>
    Private Shared FensaraEncoding As Encoding = Encoding.Default
    ''' <summary>
    ''' Selects which native family a private helper calls: the unsuffixed imports, the InProcDS
    ''' imports, or the InDS imports, which also need the dataset name held in DsDatasetName.
    ''' </summary>
    Private Enum Mode
        DS_MODE = 0
        PROCDS_MODE
        DATASTEP_MODE
    End Enum
    ''' <summary>
    ''' Byte count of the most recent StringToEncodePtr result without its terminator, or 0 after a
    ''' Nothing input. Every conversion overwrites it, so it is only meaningful right after
    ''' converting the string whose length is wanted.
    ''' </summary>
    Private Shared localeStringLength As Integer
    ''' <summary>
    ''' Size in bytes of each of the three buffers that GetVarCMissingValuesAll allocates and
    ''' zero-fills for the native getter to write into.
    ''' </summary>
    Private Shared ReadOnly MISSING_VAL_LEN As Integer = 9
#End Region

#Region "Encoding manage method"
    ''' <summary>
    ''' This function convert .Net string to Ansi Pointer. 
    ''' It will be invoked internally before interface to FENSARA. 
    ''' </summary>
    ''' <param name="SourceData">Source Unicode string</param>
    ''' <returns>Readable Ansi Pointer bases on current encoding</returns>
    Friend Shared Function StringToEncodePtr(ByRef SourceData As String) As IntPtr
        ' A Nothing input gives a zero pointer and a length of 0. Marshal.FreeHGlobal does nothing
        ' with IntPtr.Zero, so callers free the result unconditionally, and the backend receives a
        ' null pointer.
        If SourceData Is Nothing Then
            localeStringLength = 0
            Return IntPtr.Zero
        End If
        ' The managed string is first turned into UTF-16LE bytes, because Encoding.Convert works
        ' from a source byte array to the target encoding.
        Dim unicodeByte As Byte() = Encoding.Unicode.GetBytes(SourceData)
        Dim currentEncoder As Encoding = FensaraEncoding
        ' The target encoding is chosen again on every call rather than cached, so a change of the
        ' backend's UTF-8 mode takes effect on the next conversion. FensaraEncoding only applies
        ' while that mode is off.
        If IsUTF8modeManaged() <> 0 Then
            currentEncoder = Encoding.UTF8
        End If

        ' Characters the target encoding cannot represent are handled by that encoding's fallback.
        ' Outside UTF-8 mode the backend can therefore receive text that differs from what the
        ' caller passed.
        Dim encodeByte As Byte() = Encoding.Convert(Encoding.Unicode, currentEncoder, unicodeByte)

        ' VB array bounds are upper bounds, so this array holds encodeByte.Length + 1 bytes, and
        ' the last one is the terminator. For "héllo" in UTF-8 the conversion gives 6 bytes, since
        ' é takes two, and this array holds 7.
        Dim encodeByteWithNull(encodeByte.Length) As Byte
        Array.Copy(encodeByte, encodeByteWithNull, encodeByte.Length)
        Dim nullValue As Byte = 0
        encodeByteWithNull(encodeByte.Length) = nullValue

        Dim sourcePtr As IntPtr
        ' The unmanaged copy belongs to the caller, who releases it with Marshal.FreeHGlobal after
        ' the native call. The backend cannot keep the pointer past that call.
        sourcePtr = Marshal.AllocHGlobal(encodeByteWithNull.Length)
        Marshal.Copy(encodeByteWithNull, 0, sourcePtr, encodeByteWithNull.Length)

        ' The stored length leaves out the terminator, so the "héllo" example stores 6. A caller
        ' that needs this length has to read it before converting any other string.
        localeStringLength = encodeByte.Length
        Return sourcePtr
    End Function
    ''' <summary>
    ''' This function convert an Ansi Pointer to .Net string. 
    ''' NULL stop character is expected to exist in sourcePtr. 
    ''' It will be invoked internally before return from FENSARA. 
    ''' </summary>
    ''' <param name="SourceData">Source Ansi Pointer</param>
    ''' <returns>.Net string in Unicode</returns>
    Friend Shared Function EncodePtrToString(ByRef SourceData As IntPtr) As String
        ' A zero pointer gives Nothing rather than an empty string, so callers can tell "no value"
        ' from "empty value".
        If SourceData = IntPtr.Zero Then
            Return Nothing
        End If
        Dim encodeByte As Byte()
        Dim nullValue As Byte = 0
        Dim byteLength As Integer = 0
        ' Finds the length by scanning for the first zero byte. That fits single-byte encodings
        ' and UTF-8, where a zero byte only ends the string. For the bytes 41 42 00 the scan stops
        ' with byteLength 2.
        While (nullValue <> Runtime.InteropServices.Marshal.ReadByte(SourceData, byteLength))
            byteLength = byteLength + 1
        End While

        ' When the first byte is already zero, byteLength is 0, the bounds run from 0 to -1, and
        ' the empty array decodes to an empty string.
        Dim unicodeByte(byteLength - 1) As Byte
        For i As Integer = 0 To unicodeByte.Length - 1
            unicodeByte(i) = Marshal.ReadByte(SourceData, i)
        Next

        ' The decoding encoding is chosen the same way as in StringToEncodePtr, so text written
        ' and read while the backend stays in one mode uses one encoding both ways.
        Dim currentEncoder As Encoding = FensaraEncoding
        If IsUTF8modeManaged() <> 0 Then
            currentEncoder = Encoding.UTF8
        End If
        encodeByte = Encoding.Convert(currentEncoder, Encoding.Unicode, unicodeByte)

        Dim returnString As String
        returnString = Encoding.Unicode.GetString(encodeByte)

        Return returnString
    End Function

    ''' <summary>
    ''' Decodes exactly size bytes with no scan for a terminator, so zero bytes inside the range are
    ''' decoded as characters as well. The zero-pointer check comes first, so a zero pointer gives
    ''' Nothing even when size is 0, and otherwise size 0 gives an empty string.
    ''' </summary>
    Friend Shared Function EncodePtrToString(ByRef SourceData As IntPtr, ByVal size As Integer) As String
        If SourceData = IntPtr.Zero Then
            Return Nothing
        ElseIf (size = 0) Then
            Return ""
        End If

        Dim unicodeByte(size - 1) As Byte
        For i As Integer = 0 To unicodeByte.Length - 1
            unicodeByte(i) = Marshal.ReadByte(SourceData, i)
        Next

        Dim currentEncoder As Encoding = FensaraEncoding
        If IsUTF8modeManaged() <> 0 Then
            currentEncoder = Encoding.UTF8
        End If
        Dim encodeByte As Byte() = Encoding.Convert(currentEncoder, Encoding.Unicode, unicodeByte)

        Return Encoding.Unicode.GetString(encodeByte)
    End Function

    ''' <summary>
    ''' Set current Locale for converstion. 
    ''' All the interface depend on encoding convertion will work based on current encoding from now on.
    ''' By default, the current system encoding is used.
    ''' </summary>
    ''' <param name="encodingName">Valid locale name that can be found in .net locale mapping</param>
    ''' <returns>0: successful, 1034: Locale name is not identified.</returns>
    Shared Function SetEncoding(ByRef encodingName As String) As Integer
        Dim e As EncodingInfo
        Dim encodings As EncodingInfo() = Encoding.GetEncodings()
        Dim find As Boolean = False
        ' Encoding.GetEncodings lists the encodings the runtime knows about. The first whose
        ' EncodingName equals encodingName wins; that is the display name, not a short WebName
        ' such as utf-8.
        For Each e In encodings
            If e.GetEncoding().EncodingName = encodingName Then
                ' From here on, every conversion made outside UTF-8 mode uses the matched
                ' encoding, in both directions.
                FensaraEncoding = e.GetEncoding()
                find = True
                Exit For
            End If
        Next
        ' On no match FensaraEncoding is left unchanged, and 1034 is returned.
        If Not find Then
            Return 1034
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Get current setting encoding
    ''' </summary>
    ''' <returns>Current encoding</returns>
    Shared Function GetEncoding() As Encoding
        Return FensaraEncoding
    End Function

    ''' <summary>
    ''' Get the name of encoding corresponding to current locale setting.
    ''' </summary>
    ''' <returns>Name of encoding</returns>
    Shared Function GetEncodingName() As String
        Return FensaraEncoding.EncodingName
    End Function

#End Region

#Region "Entry point of FensaraBackendApi function"

    Public Shared Function IsBackendReadyManaged() As Boolean
        Dim result As Byte

        result = IsBackendReady()
        ' Any nonzero byte counts as ready; only 0 gives False.
        Return (0 <> result)

    End Function

    Public Shared Function IsXDrivenManaged() As Boolean
        Dim result As Byte
        result = IsXDriven()
        Return (0 <> result)
    End Function

    ''' <summary>
    ''' The command line buffer is freed as soon as StartFensara returns, so the backend must have
    ''' finished reading it by then.
    ''' </summary>
    Public Shared Function StartFensaraManaged(ByVal commandline As String) As Integer
        Dim result As Integer
        Dim commandPtr As IntPtr
        ' The conversion calls IsUTF8mode before StartFensara has run, so the command line is
        ' encoded with whatever mode the backend reports at that point.
        commandPtr = StringToEncodePtr(commandline)
        result = StartFensara(commandPtr)
        Marshal.FreeHGlobal(commandPtr)
        ' Only a 0 result leads to the mode switch, and the status of SetXDriveMode does not
        ' change what this method returns.
        If 0 = result Then
            SetXDriveMode(2) ' Mode for XDriver API
        End If
        Return result
    End Function

    ''' <summary>
    ''' This stops the backend; no managed state here is reset, so FensaraEncoding and DsDatasetName
    ''' keep their values.
    ''' </summary>
    Public Shared Sub StopFensaraManaged()
        StopFensara()
    End Sub

    Public Shared Function SubmitManaged(ByVal command As String, ByVal length As Integer) As Integer
        Dim commandPtr As IntPtr
        commandPtr = StringToEncodePtr(command)
        ' localeStringLength still holds the encoded length of command here, because no other
        ' string is converted in between. For text with é in UTF-8 mode it is larger than the
        ' character count.
        Dim result As Integer = Submit(commandPtr, localeStringLength)
        Marshal.FreeHGlobal(commandPtr)
        Return result
    End Function

    Public Shared Function QueueCommandPartManaged(ByVal line As String, ByVal length As Integer) As Integer
        Dim result As Integer
        Dim linePtr As IntPtr
        linePtr = StringToEncodePtr(line)

        ' As in SubmitManaged, the length is that of line's conversion just above. Any new
        ' conversion added between these two lines would change the count that is sent.
        result = QueueCommandPart(linePtr, localeStringLength)
        Marshal.FreeHGlobal(linePtr)
        Return result
    End Function

    Public Shared Function PostFensaraOutputManaged(ByVal text As String, ByVal length As Integer) As Integer
        Dim result As Integer
        Dim textPtr As IntPtr
        textPtr = StringToEncodePtr(text)
        ' The byte count of the encoded text is sent together with the pointer; a Nothing text
        ' gives a zero pointer and a count of 0.
        result = PostFensaraOutput(textPtr, localeStringLength)
        Marshal.FreeHGlobal(textPtr)
        Return result
    End Function
    Public Shared Function GetVariableCountManaged(ByRef errLevel As Integer) As UInteger
        Dim result As UInteger
        ' The count is returned without checking errLevel, so the caller has to inspect errLevel
        ' before using it.
        result = GetVariableCount(errLevel)
        Return result
    End Function

    Public Shared Function GetRowCountManaged(ByRef errLevel As Integer) As Integer
        Dim result As Integer
        ' errLevel is passed straight through in the same way, and the row count is returned as a
        ' signed Integer.
        result = GetRowCount(errLevel)
        Return result
    End Function

    Public Shared Function GetVariableNameManaged(ByVal index As Integer, ByRef errLevel As Integer) As String
        Dim result As String
        Dim varName As IntPtr
        ' The returned pointer is decoded with the current encoding whatever errLevel says; a zero
        ' pointer gives Nothing.
        varName = GetVariableName(index, errLevel)
        'Call for ByRef return FENSARABackend variables , such as string 
        result = EncodePtrToString(varName)
        Return result
    End Function

    Public Shared Function GetVariableLabelManaged(ByVal index As Integer, ByRef errLevel As Integer) As String
        Dim result As String
        Dim varLabel As IntPtr
        ' If the backend returns a zero pointer, the label is Nothing, not an empty string.
        varLabel = GetVariableLabel(index, errLevel)
        'Call for ByRef return FENSARABackend variables , such as string 
        result = EncodePtrToString(varLabel)
        Return result
    End Function

    Public Shared Function GetVariableTypeManaged(ByVal index As Integer, ByRef errLevel As Integer) As Integer
        Dim result As Integer
        result = GetVariableType(index, errLevel)
        Return result
    End Function

    Public Shared Function GetVariableFormatManaged(ByVal index As Integer, ByRef errLevel As Integer) As String
        Dim result As String
        Dim varFormat As IntPtr
        varFormat = GetVariableFormat(index, errLevel)
        'Call for ByRef return FENSARABackend variables , such as string 
        result = EncodePtrToString(varFormat)
        Return result
    End Function

    Public Shared Function GetVariableMeasurementLevelManaged(ByVal index As Integer, ByRef errLevel As Integer) As Integer
        Dim result As Integer
        result = GetVariableMeasurementLevel(index, errLevel)
        Return result
    End Function

    ''' <summary>
    ''' CreateXPathDictionaryManaged and RemoveXPathHandleManaged take the same string handle.
    ''' EvaluateXPathManaged and GetXmlUtf16Managed name a dictionary by that string too.
    ''' </summary>
    Public Shared Function CreateXPathDictionaryManaged(ByVal handle As String) As Integer
        Dim result As Integer
        Dim handlePtr As IntPtr
        handlePtr = StringToEncodePtr(handle)
        result = CreateXPathDictionary(handlePtr)
        Marshal.FreeHGlobal(handlePtr)
        Return result
    End Function

    Public Shared Function RemoveXPathHandleManaged(ByVal handle As String) As Integer
        Dim result As Integer
        Dim handlePtr As IntPtr
        handlePtr = StringToEncodePtr(handle)
        result = RemoveXPathHandle(handlePtr)
        Marshal.FreeHGlobal(handlePtr)
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty array, when errLevel is nonzero or the list is empty.
    ''' GetHandleListManaged and GetSplitVariableNamesManaged return an empty array in those cases.
    ''' </summary>
    Public Shared Function EvaluateXPathManaged(ByVal handle As String, ByVal context As String, ByVal expression As String, ByRef errLevel As Integer) As String()
        Dim result() As String = Nothing
        Dim listHandle As IntPtr
        Dim handlePtr As IntPtr
        handlePtr = StringToEncodePtr(handle)
        Dim contextPtr As IntPtr
        contextPtr = StringToEncodePtr(context)
        Dim expressPtr As IntPtr
        expressPtr = StringToEncodePtr(expression)
        ' The three input buffers are freed right after EvaluateXPath returns, before the result
        ' list is read.
        listHandle = EvaluateXPath(handlePtr, contextPtr, expressPtr, errLevel)
        Marshal.FreeHGlobal(handlePtr)
        Marshal.FreeHGlobal(contextPtr)
        Marshal.FreeHGlobal(expressPtr)

        ' The list handle is read and released only when errLevel is 0; on an error it is never
        ' passed to GetStringListLength or RemoveStringList.
        If (errLevel = 0) Then
            Dim listLength As Integer
            listLength = GetStringListLength(listHandle)
            If ((errLevel = 0) And (listLength > 0)) Then ' That is no error and one string member found at least.
                ReDim result(listLength - 1)
                For i As Integer = 0 To (result.Length - 1)
                    ' Each element is copied into a managed string before RemoveStringList runs,
                    ' so the returned array does not depend on the list handle.
                    result(i) = EncodePtrToString(GetStringFromList(listHandle, i))
                Next
            End If
            RemoveStringList(listHandle)
        End If

        Return result
    End Function

    ''' <summary>
    ''' The XML is decoded as UTF-16 with Marshal.PtrToStringUni, bypassing FensaraEncoding and UTF-8
    ''' mode. A null pointer gives Nothing.
    ''' </summary>
    Public Shared Function GetXmlUtf16Managed(ByVal handle As String, ByRef errLevel As Integer) As String
        Dim result As String = Nothing
        Dim resultPtr As IntPtr
        Dim handlePtr As IntPtr
        handlePtr = StringToEncodePtr(handle)
        ' The handle is encoded with the backend encoding even though the XML that comes back is
        ' read as UTF-16.
        resultPtr = GetXmlUtf16(handlePtr, errLevel)
        Marshal.FreeHGlobal(handlePtr)
        result = Marshal.PtrToStringUni(resultPtr)
        Return result
    End Function

    Public Shared Function GetHandleListManaged(ByRef errLevel As Integer) As String()
        ' Dim result(-1) creates a zero-length array. Callers therefore get an empty array, never
        ' Nothing, on an error or when the list is empty.
        Dim result(-1) As String ' The empty list
        Dim listHandle As IntPtr
        listHandle = GetHandleList(errLevel)

        If (errLevel = 0) Then
            Dim listLength As Integer
            listLength = GetStringListLength(listHandle)
            If ((errLevel = 0) And (listLength > 0)) Then ' No error and one string member found at least.
                ReDim result(listLength - 1)
                For i As Integer = 0 To (result.Length - 1)
                    result(i) = EncodePtrToString(GetStringFromList(listHandle, i))
                Next
            End If
            RemoveStringList(listHandle)
        End If

        Return result
    End Function

    Public Shared Function GetNumericValueManaged(ByVal varIndex As UInteger, ByRef result As Double, ByRef isMissing As Integer) As Integer
        Dim errLevel As Integer
        ' The value and the missing flag come back through the ByRef arguments, which are handed
        ' straight to the import. The return value is only the status.
        errLevel = GetNumericValue(varIndex, result, isMissing)
        Return errLevel
    End Function

    Public Shared Function GetStringValueManaged(ByVal varIndex As UInteger, ByRef result As String, ByVal bufferLength As Integer, ByRef isMissing As Integer) As Integer
        Dim errLevel As Integer
        Dim tempResult As IntPtr
        ' The caller's bufferLength sets both the size of the allocation and the byte count passed
        ' to GetStringValue, and it is also the count decoded afterwards.
        tempResult = Marshal.AllocHGlobal(bufferLength)
        errLevel = GetStringValue(varIndex, tempResult, bufferLength, isMissing)
        ' The two-argument EncodePtrToString decodes all bufferLength bytes rather than stopping
        ' at the first zero byte, and the buffer is freed only after decoding.
        result = EncodePtrToString(tempResult, bufferLength)
        Marshal.FreeHGlobal(tempResult)
        Return errLevel
    End Function
    ''' <summary>
    ''' NextCaseManaged, RemoveCaseCursorManaged, GetCursorPositionManaged and HasCursorManaged
    ''' return the backend status untouched. Any other result travels through their ByRef arguments.
    ''' </summary>
    Public Shared Function NextCaseManaged() As Integer
        Dim errLevel As Integer
        errLevel = NextCase()
        Return errLevel
    End Function

    Public Shared Function RemoveCaseCursorManaged() As Integer
        Dim errLevel As Integer
        errLevel = RemoveCaseCursor()
        Return errLevel
    End Function

    Public Shared Function GetVariableFormatTypeManaged(ByVal varIndex As Integer, ByRef formatType As Integer, ByRef formatWidth As Integer, ByRef formatDecimal As Integer) As Integer
        Dim errLevel As Integer
        errLevel = GetVariableFormatType(varIndex, formatType, formatWidth, formatDecimal)
        Return errLevel
    End Function

    Public Shared Function GetCursorPositionManaged(ByRef curPos As Integer) As Integer
        Dim errLevel As Integer
        errLevel = GetCursorPosition(curPos)
        Return errLevel
    End Function

    Public Shared Function MakeCaseCursorManaged() As Integer
        Dim level As Integer
        ' The parameterless overload sends the access string "R", and the overload below lets the
        ' caller choose the string.
        Dim accessStr As String = "R"
        Dim accessType As IntPtr
        accessType = StringToEncodePtr(accessStr)
        level = MakeCaseCursor(accessType)
        Marshal.FreeHGlobal(accessType)
        Return level
    End Function

    Public Shared Function MakeCaseCursorManaged(ByVal accessType As String) As Integer
        Dim level As Integer
        Dim accessTypePtr As IntPtr
        ' A Nothing accessType is sent as a zero pointer.
        accessTypePtr = StringToEncodePtr(accessType)
        level = MakeCaseCursor(accessTypePtr)
        Marshal.FreeHGlobal(accessTypePtr)
        Return level
    End Function

    Public Shared Function GetVarCMissingValuesManaged(ByVal index As Integer, ByRef missingFormat As Integer, ByRef v1 As String, ByRef v2 As String, ByRef v3 As String) As Integer
        ' Delegates with DS_MODE, which calls the unsuffixed GetVarCMissingValues; DsDatasetName
        ' is not read in this mode.
        Return GetVarCMissingValuesAll(index, missingFormat, v1, v2, v3, Mode.DS_MODE)
    End Function

    Public Shared Function GetVarNMissingValuesManaged(ByVal index As Integer, ByRef missingFormat As Integer, ByRef v1 As Double, ByRef v2 As Double, ByRef v3 As Double) As Integer
        Dim errLevel As Integer
        ' The numeric form needs no buffers, so it calls the import directly instead of going
        ' through a Mode helper.
        errLevel = GetVarNMissingValues(index, missingFormat, v1, v2, v3)
        Return errLevel
    End Function

    Public Shared Function HasCursorManaged(ByRef hasCur As Integer) As Integer
        Dim errLevel As Integer
        errLevel = HasCursor(hasCur)
        Return errLevel
    End Function

    ''' <summary>
    ''' The pivot-table wrappers follow one pattern: encode each string argument, call the import,
    ''' free every buffer, and return the status. Boolean and numeric arguments pass unchanged.
    ''' </summary>
    Public Shared Function StartPivotTableManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        ' The encoded outline, title and template name live only for this call, so the backend has
        ' to copy them if it needs them after it returns.
        result = StartPivotTable(outLinePtr, titlePtr, templateNamePtr, isSplit)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Return result
    End Function

    ''' <summary>
    ''' Takes the same four leading arguments as StartPivotTableManaged, with nothing after isSplit.
    ''' </summary>
    Public Shared Function HidePivotTableTitleManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        result = HidePivotTableTitle(outLinePtr, titlePtr, templateNamePtr, isSplit)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Return result
    End Function

    ''' <summary>
    ''' The caption is a fifth encoded buffer, freed with the other three once the call returns.
    ''' </summary>
    Public Shared Function PivotTableCaptionManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal caption As String) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr, captionPtr As IntPtr
        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        captionPtr = StringToEncodePtr(caption)
        result = PivotTableCaption(outLinePtr, titlePtr, templateNamePtr, isSplit, captionPtr)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(captionPtr)
        Return result
    End Function

    ''' <summary>
    ''' nMinInPoints is passed unchanged as an integer; only the three names are encoded.
    ''' </summary>
    Public Shared Function MinDataColumnWidthManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal nMinInPoints As Integer) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        result = MinDataColumnWidth(outLinePtr, titlePtr, templateNamePtr, isSplit, nMinInPoints)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Return result
    End Function

    ''' <summary>
    ''' Mirrors MinDataColumnWidthManaged, with nMaxInPoints passed unchanged in the last slot.
    ''' </summary>
    Public Shared Function MaxDataColumnWidthManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal nMaxInPoints As Integer) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        result = MaxDataColumnWidth(outLinePtr, titlePtr, templateNamePtr, isSplit, nMaxInPoints)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Return result
    End Function

    ''' <summary>
    ''' dimName is the only string besides the leading table arguments; place, position and the two
    ''' hide flags pass by value.
    ''' </summary>
    Public Shared Function AddDimensionManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim dimNamePtr As IntPtr

        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        result = AddDimension(outLinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Return result
    End Function

    ''' <summary>
    ''' Each SetFormatSpec wrapper is a direct pass-through with no string conversion, so it neither
    ''' touches localeStringLength nor queries IsUTF8mode.
    ''' </summary>
    Public Shared Function SetFormatSpecCoefficientManaged() As Integer
        Dim result As Integer
        result = SetFormatSpecCoefficient()
        Return result
    End Function

    Public Shared Function SetFormatSpecCoefficientSEManaged() As Integer
        Dim result As Integer
        result = SetFormatSpecCoefficientSE()
        Return result
    End Function

    Public Shared Function SetFormatSpecCoefficientVarManaged() As Integer
        Dim result As Integer
        result = SetFormatSpecCoefficientVar()
        Return result
    End Function

    Public Shared Function SetFormatSpecCorrelationManaged() As Integer
        Dim result As Integer
        result = SetFormatSpecCorrelation()
        Return result
    End Function

    Public Shared Function SetFormatSpecGeneralStatManaged() As Integer
        Dim result As Integer
        result = SetFormatSpecGeneralStat()
        Return result
    End Function

    ''' <summary>
    ''' varIndex is passed unchanged as a signed Integer, as it is in the other SetFormatSpec
    ''' wrappers that take one.
    ''' </summary>
    Public Shared Function SetFormatSpecMeanManaged(ByVal varIndex As Integer) As Integer
        Dim result As Integer
        result = SetFormatSpecMean(varIndex)
        Return result
    End Function

    Public Shared Function SetFormatSpecCountManaged() As Integer
        Dim result As Integer
        result = SetFormatSpecCount()
        Return result
    End Function

    Public Shared Function SetFormatSpecPercentManaged() As Integer
        Dim result As Integer
        result = SetFormatSpecPercent()
        Return result
    End Function

    Public Shared Function SetFormatSpecPercentNoSignManaged() As Integer
        Dim result As Integer
        result = SetFormatSpecPercentNoSign()
        Return result
    End Function
    Public Shared Function SetFormatSpecProportionManaged() As Integer
        Dim result As Integer
        result = SetFormatSpecProportion()
        Return result
    End Function

    Public Shared Function SetFormatSpecSignificanceManaged() As Integer
        Dim result As Integer
        result = SetFormatSpecSignificance()
        Return result
    End Function

    Public Shared Function SetFormatSpecResidualManaged() As Integer
        Dim result As Integer
        result = SetFormatSpecResidual()
        Return result
    End Function

    Public Shared Function SetFormatSpecVariableManaged(ByVal varIndex As Integer) As Integer
        Dim result As Integer
        result = SetFormatSpecVariable(varIndex)
        Return result
    End Function

    Public Shared Function SetFormatSpecStdDevManaged(ByVal varIndex As Integer) As Integer
        Dim result As Integer
        result = SetFormatSpecStdDev(varIndex)
        Return result
    End Function

    Public Shared Function SetFormatSpecDifferenceManaged(ByVal varIndex As Integer) As Integer
        Dim result As Integer
        result = SetFormatSpecDifference(varIndex)
        Return result
    End Function

    Public Shared Function SetFormatSpecSumManaged(ByVal varIndex As Integer) As Integer
        Dim result As Integer
        result = SetFormatSpecSum(varIndex)
        Return result
    End Function

    ''' <summary>
    ''' category is a Double passed by value, so only the four names are encoded and freed.
    ''' </summary>
    Public Shared Function AddNumberCategoryManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal category As Double) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim dimNamePtr As IntPtr
        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        result = AddNumberCategory(outLinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, category)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Return result
    End Function

    ''' <summary>
    ''' The string category is encoded last, after dimName, and is freed together with the other
    ''' buffers.
    ''' </summary>
    Public Shared Function AddStringCategoryManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal category As String) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim dimNamePtr As IntPtr
        Dim categoryPtr As IntPtr
        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        categoryPtr = StringToEncodePtr(category)
        result = AddStringCategory(outLinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, categoryPtr)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Marshal.FreeHGlobal(categoryPtr)
        Return result
    End Function

    ''' <summary>
    ''' Here category is an Integer passed unchanged, so no fifth buffer is needed.
    ''' </summary>
    Public Shared Function AddVarNameCategoryManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal category As Integer) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim dimNamePtr As IntPtr

        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        result = AddVarNameCategory(outLinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, category)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Return result
    End Function

    ''' <summary>
    ''' category is an Integer and d a Double; both follow the dimension arguments by value.
    ''' </summary>
    Public Shared Function AddVarValueDoubleCategoryManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal category As Integer, ByVal d As Double) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim dimNamePtr As IntPtr

        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        result = AddVarValueDoubleCategory(outLinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, category, d)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Return result
    End Function

    ''' <summary>
    ''' ch is encoded into a fifth buffer next to the integer category.
    ''' </summary>
    Public Shared Function AddVarValueStringCategoryManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal category As Integer, ByVal ch As String) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim dimNamePtr As IntPtr
        Dim valPtr As IntPtr

        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        valPtr = StringToEncodePtr(ch)
        result = AddVarValueStringCategory(outLinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, category, valPtr)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Marshal.FreeHGlobal(valPtr)
        Return result
    End Function

    ''' <summary>
    ''' The numeric cellVal follows the dimension arguments by value, so the buffer handling matches
    ''' AddNumberCategoryManaged.
    ''' </summary>
    Public Shared Function SetNumberCellManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal cellVal As Double) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim dimNamePtr As IntPtr
        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        result = SetNumberCell(outLinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, cellVal)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Return result
    End Function

    ''' <summary>
    ''' The string cellVal is encoded into a fifth buffer, in the same slot that
    ''' AddStringCategoryManaged uses for its category.
    ''' </summary>
    Public Shared Function SetStringCellManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal cellVal As String) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim dimNamePtr As IntPtr
        Dim cellValPtr As IntPtr
        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        cellValPtr = StringToEncodePtr(cellVal)
        result = SetStringCell(outLinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, cellValPtr)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Marshal.FreeHGlobal(cellValPtr)
        Return result
    End Function

    ''' <summary>
    ''' cellVal is an Integer passed unchanged; only the four names are encoded.
    ''' </summary>
    Public Shared Function SetVarNameCellManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal cellVal As Integer) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim dimNamePtr As IntPtr

        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        result = SetVarNameCell(outLinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, cellVal)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Return result
    End Function

    ''' <summary>
    ''' cellVal and d pass by value after the dimension arguments, matching
    ''' AddVarValueDoubleCategoryManaged.
    ''' </summary>
    Public Shared Function SetVarValueDoubleCellManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal cellVal As Integer, ByVal d As Double) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim dimNamePtr As IntPtr

        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        result = SetVarValueDoubleCell(outLinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, cellVal, d)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Return result

    End Function

    ''' <summary>
    ''' ch is encoded into a fifth buffer and freed after the call, as in
    ''' AddVarValueStringCategoryManaged.
    ''' </summary>
    Public Shared Function SetVarValueStringCellManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal cellVal As Integer, ByVal ch As String) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim dimNamePtr As IntPtr
        Dim valPtr As IntPtr

        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        valPtr = StringToEncodePtr(ch)
        result = SetVarValueStringCell(outLinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, cellVal, valPtr)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Marshal.FreeHGlobal(valPtr)
        Return result
    End Function

    ''' <summary>
    ''' footnotes is encoded and sent in the slot that SetStringCell uses for cellVal, after the
    ''' full dimension argument list.
    ''' </summary>
    Public Shared Function AddCellFootnotesManaged(ByVal outLine As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal footnotes As String) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim dimNamePtr As IntPtr
        Dim footnotesPtr As IntPtr

        outLinePtr = StringToEncodePtr(outLine)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        footnotesPtr = StringToEncodePtr(footnotes)
        result = AddCellFootnotes(outLinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, footnotesPtr)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Marshal.FreeHGlobal(footnotesPtr)
        Return result
    End Function

    ''' <summary>
    ''' outline, name and line are three separate buffers; nSkip is passed unchanged.
    ''' </summary>
    Public Shared Function AddTextBlockManaged(ByVal outLine As String, ByVal name As String, ByVal line As String, ByVal nSkip As Integer) As Integer
        Dim result As Integer
        Dim outLinePtr As IntPtr, namePtr As IntPtr
        Dim linePtr As IntPtr

        outLinePtr = StringToEncodePtr(outLine)
        namePtr = StringToEncodePtr(name)
        linePtr = StringToEncodePtr(line)
        result = AddTextBlock(outLinePtr, namePtr, linePtr, nSkip)
        Marshal.FreeHGlobal(outLinePtr)
        Marshal.FreeHGlobal(namePtr)
        Marshal.FreeHGlobal(linePtr)
        Return result
    End Function

    ''' <summary>
    ''' StartProcedureManaged, SplitChangeManaged and EndProcedureManaged are thin wrappers; only
    ''' the first two encode a procedure name.
    ''' </summary>
    Public Shared Function StartProcedureManaged(ByVal procName As String) As Integer
        Dim result As Integer

        Dim procNamePtr As IntPtr

        procNamePtr = StringToEncodePtr(procName)
        result = StartProcedure(procNamePtr)
        Marshal.FreeHGlobal(procNamePtr)
        Return result
    End Function

    Public Shared Function SplitChangeManaged(ByVal procName As String) As Integer
        Dim result As Integer

        Dim procNamePtr As IntPtr

        procNamePtr = StringToEncodePtr(procName)
        result = SplitChange(procNamePtr)
        Marshal.FreeHGlobal(procNamePtr)
        Return result
    End Function

    Public Shared Function EndProcedureManaged() As Integer
        Dim result As Integer

        result = EndProcedure()
        Return result
    End Function

    Public Shared Function SetVarNameAndTypeManaged(ByVal varName() As String, ByVal varType() As Integer, ByVal numOfVar As UInteger) As Integer
        ' numOfVar must not exceed the length of varName or varType, because both arrays are
        ' indexed up to numOfVar - 1.
        Dim varNamePtrs(numOfVar - 1) As IntPtr
        Dim i As UInteger

        ' Each name gets its own buffer, and all of them stay allocated until SetVarNameAndType
        ' returns, because the native array holds their addresses.
        For i = 0 To numOfVar - 1
            varNamePtrs(i) = StringToEncodePtr(varName(i))
        Next i
        Dim result As Integer
        result = SetVarNameAndType(varNamePtrs, varType, numOfVar)
        ' The name buffers are freed one by one after the call; varType is handed over as the
        ' managed array itself.
        For i = 0 To numOfVar - 1
            Marshal.FreeHGlobal(varNamePtrs(i))
        Next i
        Return result
    End Function

    Public Shared Function SetVarLabelManaged(ByVal varName As String, ByVal varLabel As String) As Integer
        Dim result As Integer
        Dim varNamePtr As IntPtr
        Dim varLabelPtr As IntPtr
        varNamePtr = StringToEncodePtr(varName)
        varLabelPtr = StringToEncodePtr(varLabel)
        ' Both the name and the label are encoded; a Nothing label reaches the backend as a zero
        ' pointer.
        result = SetVarLabel(varNamePtr, varLabelPtr)
        Marshal.FreeHGlobal(varNamePtr)
        Marshal.FreeHGlobal(varLabelPtr)
        Return result
    End Function

    Public Shared Function SetVarCValueLabelManaged(ByVal varName As String, ByVal value As String, ByVal label As String) As Integer
        Dim result As Integer
        Dim varNamePtr As IntPtr
        Dim varValuePtr As IntPtr
        Dim varLabelPtr As IntPtr
        varNamePtr = StringToEncodePtr(varName)
        varValuePtr = StringToEncodePtr(value)
        varLabelPtr = StringToEncodePtr(label)
        ' Name, string value and label take three buffers, freed in the same order after the call.
        result = SetVarCValueLabel(varNamePtr, varValuePtr, varLabelPtr)
        Marshal.FreeHGlobal(varNamePtr)
        Marshal.FreeHGlobal(varValuePtr)
        Marshal.FreeHGlobal(varLabelPtr)
        Return result
    End Function

    Public Shared Function SetVarNValueLabelManaged(ByVal varName As String, ByVal value As Double, ByVal label As String) As Integer
        Dim result As Integer
        Dim varNamePtr As IntPtr

        Dim varLabelPtr As IntPtr
        varNamePtr = StringToEncodePtr(varName)

        varLabelPtr = StringToEncodePtr(label)
        ' The numeric value travels as a Double, so only the name and the label are encoded.
        result = SetVarNValueLabel(varNamePtr, value, varLabelPtr)
        Marshal.FreeHGlobal(varNamePtr)

        Marshal.FreeHGlobal(varLabelPtr)
        Return result
    End Function

    Public Shared Function SetVarCMissingValuesManaged(ByVal varName As String, ByVal missingFormat As Integer, ByVal missingVal1 As String, ByVal missingVal2 As String, ByVal missingVal3 As String) As Integer
        Dim result As Integer
        Dim varNamePtr, varMissVal1Ptr, varMissVal2Ptr, varMissVal3Ptr As IntPtr
        varNamePtr = StringToEncodePtr(varName)
        varMissVal1Ptr = StringToEncodePtr(missingVal1)
        varMissVal2Ptr = StringToEncodePtr(missingVal2)
        varMissVal3Ptr = StringToEncodePtr(missingVal3)
        ' Any of the three values may be Nothing, which reaches the backend as a zero pointer;
        ' missingFormat is passed unchanged.
        result = SetVarCMissingValues(varNamePtr, missingFormat, varMissVal1Ptr, varMissVal2Ptr, varMissVal3Ptr)
        Marshal.FreeHGlobal(varNamePtr)
        Marshal.FreeHGlobal(varMissVal1Ptr)
        Marshal.FreeHGlobal(varMissVal2Ptr)
        Marshal.FreeHGlobal(varMissVal3Ptr)
        Return result
    End Function

    Public Shared Function SetVarNMissingValuesManaged(ByVal varName As String, ByVal missingFormat As Integer, ByVal missingVal1 As Double, ByVal missingVal2 As Double, ByVal missingVal3 As Double) As Integer
        Dim result As Integer
        Dim varNamePtr As IntPtr

        varNamePtr = StringToEncodePtr(varName)

        ' The three numeric values go by value, so only the variable name needs a buffer.
        result = SetVarNMissingValues(varNamePtr, missingFormat, missingVal1, missingVal2, missingVal3)
        Marshal.FreeHGlobal(varNamePtr)

        Return result
    End Function

    Public Shared Function SetVarMeasureLevelManaged(ByVal varName As String, ByVal measureLevel As Integer) As Integer
        Dim result As Integer
        Dim varNamePtr As IntPtr

        varNamePtr = StringToEncodePtr(varName)
        ' These setters identify the variable by its encoded name, whereas the InDS setters
        ' further down use a dataset name and an index.
        result = SetVarMeasureLevel(varNamePtr, measureLevel)
        Marshal.FreeHGlobal(varNamePtr)

        Return result
    End Function

    Public Shared Function SetVarAlignmentManaged(ByVal varName As String, ByVal alignment As Integer) As Integer
        Dim result As Integer
        Dim varNamePtr As IntPtr

        varNamePtr = StringToEncodePtr(varName)
        result = SetVarAlignment(varNamePtr, alignment)
        Marshal.FreeHGlobal(varNamePtr)

        Return result
    End Function

    Public Shared Function SetVarFormatManaged(ByVal varName As String, ByVal writeType As Integer, ByVal writeWid As Integer, ByVal writeDec As Integer) As Integer
        Dim result As Integer
        Dim varNamePtr As IntPtr

        varNamePtr = StringToEncodePtr(varName)
        result = SetVarFormat(varNamePtr, writeType, writeWid, writeDec)
        Marshal.FreeHGlobal(varNamePtr)

        Return result
    End Function

    Public Shared Function CommitHeaderManaged() As Integer
        Dim result As Integer
        result = CommitHeader()
        Return result
    End Function

    Public Shared Function SetValueCharManaged(ByVal varName As String, ByVal value As String, ByVal length As Integer) As Integer
        Dim result As Integer
        Dim varNamePtr As IntPtr
        Dim varValuePtr As IntPtr
        ' The variable name is encoded first and the value second, so localeStringLength holds the
        ' value's byte count when it is read on the next line. Swapping these two conversions
        ' would send the length of the name instead.
        varNamePtr = StringToEncodePtr(varName)
        varValuePtr = StringToEncodePtr(value)
        ' The encoded byte count of value is sent; a Nothing value sends a zero pointer with
        ' length 0.
        result = SetValueChar(varNamePtr, varValuePtr, localeStringLength)
        Marshal.FreeHGlobal(varNamePtr)
        Marshal.FreeHGlobal(varValuePtr)
        Return result
    End Function

    Public Shared Function SetValueNumericManaged(ByVal varName As String, ByVal value As Double) As Integer
        Dim result As Integer
        Dim varNamePtr As IntPtr
        varNamePtr = StringToEncodePtr(varName)
        result = SetValueNumeric(varNamePtr, value)
        Marshal.FreeHGlobal(varNamePtr)
        Return result
    End Function

    Public Shared Function CommitCaseRecordManaged() As Integer
        Dim result As Integer
        result = CommitCaseRecord()
        Return result
    End Function

    Public Shared Function CommitNewCaseManaged() As Integer
        Dim result As Integer
        result = CommitNewCase()
        Return result
    End Function

    Public Shared Function EndChangesManaged() As Integer
        Dim result As Integer
        result = EndChanges()
        Return result
    End Function

    ''' <summary>
    ''' endSplit is written by the backend, and the return value is a separate status.
    ''' </summary>
    Public Shared Function IsEndSplitManaged(ByRef endSplit As Integer) As Integer
        Dim result As Integer
        result = IsEndSplit(endSplit)
        Return result
    End Function

    Public Shared Function GetVarAttributeNamesManaged(ByVal index As Integer, ByRef name() As String) As Integer
        ' DS_MODE selects GetVarAttributeNames. On a nonzero status the caller's name array is
        ' left as it was.
        Return GetVarAttributeNamesAll(index, name, Mode.DS_MODE)
    End Function

    ''' <summary>
    ''' attrName is encoded inside GetVarAttributesAll, which also frees it on every path.
    ''' </summary>
    Public Shared Function GetVarAttributesManaged(ByVal index As Integer, ByVal attrName As String, ByRef attr() As String) As Integer
        Return GetVarAttributesAll(index, attrName, attr, Mode.DS_MODE)
    End Function

    Public Shared Function SetVarAttributesManaged(ByVal varName As String, ByVal attrName As String, ByVal value As String, ByVal index As Integer) As Integer
        Dim result As Integer

        Dim varNamePtr As IntPtr, attrNamePtr As IntPtr, valuePtr As IntPtr
        varNamePtr = StringToEncodePtr(varName)
        attrNamePtr = StringToEncodePtr(attrName)
        valuePtr = StringToEncodePtr(value)
        ' One value goes per call together with its index, whereas SetVarAttributesInDSManaged
        ' sends a whole array of values at once.
        result = SetVarAttributes(varNamePtr, attrNamePtr, valuePtr, index)
        Marshal.FreeHGlobal(varNamePtr)
        Marshal.FreeHGlobal(attrNamePtr)
        Marshal.FreeHGlobal(valuePtr)
        Return result
    End Function

    Public Shared Function GetRowCountInProcDSManaged(ByRef errCode As Integer) As Integer
        Dim result As Integer
        ' The InProcDS getters return the same shapes as the unsuffixed ones and, like them, leave
        ' checking errCode to the caller.
        result = GetRowCountInProcDS(errCode)
        Return result
    End Function

    Public Shared Function GetVariableCountInProcDSManaged(ByRef errCode As Integer) As UInteger
        Dim result As UInteger
        result = GetVariableCountInProcDS(errCode)
        Return result
    End Function

    Public Shared Function GetVariableFormatInProcDSManaged(ByVal index As Integer, ByRef errCode As Integer) As String
        Dim result As String
        Dim varFormat As IntPtr
        varFormat = GetVariableFormatInProcDS(index, errCode)
        'Call for ByRef return FENSARABackend variables , such as string 
        result = EncodePtrToString(varFormat)
        Return result
    End Function

    Public Shared Function GetVariableLabelInProcDSManaged(ByVal index As Integer, ByRef errCode As Integer) As String
        Dim result As String
        Dim varLabel As IntPtr
        varLabel = GetVariableLabelInProcDS(index, errCode)
        'Call for ByRef return FENSARABackend variables , such as string 
        result = EncodePtrToString(varLabel)
        Return result
    End Function

    Public Shared Function GetVariableMeasurementLevelInProcDSManaged(ByVal index As Integer, ByRef errCode As Integer) As Integer
        Dim result As Integer
        result = GetVariableMeasurementLevelInProcDS(index, errCode)
        Return result
    End Function

    Public Shared Function GetVariableNameInProcDSManaged(ByVal index As Integer, ByRef errCode As Integer) As String
        Dim result As String
        Dim varName As IntPtr
        varName = GetVariableNameInProcDS(index, errCode)
        result = EncodePtrToString(varName)
        Return result
    End Function

    Public Shared Function GetVariableTypeInProcDSManaged(ByVal index As Integer, ByRef errCode As Integer) As Integer
        Dim result As Integer
        result = GetVariableTypeInProcDS(index, errCode)
        Return result
    End Function

    Public Shared Function GetVarAttributeNamesInProcDSManaged(ByVal index As Integer, ByRef name() As String) As Integer
        ' PROCDS_MODE routes to GetVarAttributeNamesInProcDS, and the array is freed with the same
        ' FreeAttributeNames used for DS_MODE.
        Return GetVarAttributeNamesAll(index, name, Mode.PROCDS_MODE)
    End Function

    Public Shared Function GetVarAttributesInProcDSManaged(ByVal index As Integer, ByVal attrName As String, ByRef attr() As String) As Integer
        Return GetVarAttributesAll(index, attrName, attr, Mode.PROCDS_MODE)
    End Function

    Public Shared Function GetVarCMissingValuesInProcDSManaged(ByVal index As Integer, ByRef missingFormat As Integer, ByRef v1 As String, ByRef v2 As String, ByRef v3 As String) As Integer
        ' PROCDS_MODE uses the same three MISSING_VAL_LEN buffers as the DS_MODE call.
        Return GetVarCMissingValuesAll(index, missingFormat, v1, v2, v3, Mode.PROCDS_MODE)
    End Function

    Public Shared Function GetVarNMissingValuesInProcDSManaged(ByVal index As Integer, ByRef missingFormat As Integer, ByRef v1 As Double, ByRef v2 As Double, ByRef v3 As Double) As Integer
        Dim result As Integer
        result = GetVarNMissingValuesInProcDS(index, missingFormat, v1, v2, v3)
        Return result
    End Function
    Public Shared Function GetVariableFormatTypeInProcDSManaged(ByVal varIndex As Integer, ByRef formatType As Integer, ByRef formatWidth As Integer, ByRef formatDecimal As Integer) As Integer
        Dim result As Integer
        result = GetVariableFormatTypeInProcDS(varIndex, formatType, formatWidth, formatDecimal)
        Return result
    End Function

    Public Shared Function HasProcedureManaged() As Boolean
        Dim result As Integer
        result = HasProcedure()
        ' Only an exact 1 gives True, and any other value gives False, unlike
        ' IsBackendReadyManaged, where any nonzero byte counts.
        Return (result = 1)
    End Function

    Public Shared Function GetWeightVarManaged(ByRef errLevel As Integer) As String
        Dim result As String
        Dim varname As IntPtr
        varname = GetWeightVar(errLevel)
        'Call for ByRef return FENSARABackend variables , such as string 
        result = EncodePtrToString(varname)
        Return result
    End Function

    Public Shared Function GetFENSARALowHighManaged(ByRef low As Double, ByRef high As Double) As Integer
        Return GetFENSARALowHigh(low, high)
    End Function

    Public Shared Function ResetDataPassManaged() As Integer
        Return ResetDataPass()
    End Function

    Public Shared Function AllocNewVarsBufferManaged(ByVal size As UInteger) As Integer
        Return AllocNewVarsBuffer(size)

    End Function


    Public Shared Function SetOneVarNameAndTypeManaged(ByVal varName As String, ByVal varType As Integer) As Integer
        Dim varNamePtr As IntPtr
        Dim result As Integer
        varNamePtr = StringToEncodePtr(varName)

        ' Sends one name and type per call, where SetVarNameAndTypeManaged sends arrays in a
        ' single call.
        result = SetOneVarNameAndType(varNamePtr, varType)
        Marshal.FreeHGlobal(varNamePtr)

        Return result
    End Function

    Public Shared Function GetNValueLabelsManaged(ByVal index As Integer, ByRef values() As Double, ByRef labels() As String) As Integer
        Dim result As Integer = 0
        Dim numOfValueLabels As Integer
        Dim valuePtrs As IntPtr
        valuePtrs = IntPtr.Zero
        Dim labelPtrs As IntPtr
        labelPtrs = IntPtr.Zero

        ' The count comes back through numOfValueLabels and is only trusted when result is 0.
        result = GetNValueLabels(index, valuePtrs, labelPtrs, numOfValueLabels)
        If result = 0 Then

            ' With a count of 0, ReDim to upper bound -1 leaves both arrays empty and the loop
            ' does not run.
            ReDim values(numOfValueLabels - 1)
            ReDim labels(numOfValueLabels - 1)
            For i As Integer = 0 To numOfValueLabels - 1
                ' The values block holds doubles packed eight bytes apart, so element i starts at
                ' byte 8 * i; for i = 2 the bytes 16 to 23 are read.
                Dim source(7) As Byte
                For j As Integer = 0 To 7
                    source(j) = Marshal.ReadByte(valuePtrs, j + 8 * i)
                Next
                Dim doubleDest As IntPtr
                ' The eight bytes are copied into a fresh unmanaged buffer and read back with
                ' PtrToStructure as a Double; the temporary buffer is freed before the next
                ' element is read.
                doubleDest = Marshal.AllocHGlobal(8)

                Marshal.Copy(source, 0, doubleDest, 8)

                values(i) = CDbl(Marshal.PtrToStructure(doubleDest, GetType(Double)))
                Marshal.FreeHGlobal(doubleDest)

                ' Labels are an array of pointers, so the stride is IntPtr.Size: 8 bytes in a
                ' 64-bit process and 4 in a 32-bit one.
                labels(i) = EncodePtrToString(Marshal.ReadIntPtr(labelPtrs, IntPtr.Size * i))
            Next
            ' Both native arrays are released together, and only after every element has been
            ' copied into managed memory.
            FreeNValueLabels(valuePtrs, labelPtrs, numOfValueLabels)
        End If
        Return result
    End Function

    Public Shared Function GetCValueLabelsManaged(ByVal index As Integer, ByRef values() As String, ByRef labels() As String) As Integer
        Dim result As Integer = 0
        Dim numOfValueLabels As Integer
        Dim valuePtrs As IntPtr

        valuePtrs = IntPtr.Zero

        Dim labelPtrs As IntPtr
        labelPtrs = IntPtr.Zero

        ' Follows GetNValueLabelsManaged, but both arrays hold string pointers, so values and
        ' labels are read with the same stride and decoding.
        result = GetCValueLabels(index, valuePtrs, labelPtrs, numOfValueLabels)
        If result = 0 Then
            ReDim values(numOfValueLabels - 1)
            ReDim labels(numOfValueLabels - 1)
            For i As Integer = 0 To numOfValueLabels - 1
                values(i) = EncodePtrToString(Marshal.ReadIntPtr(valuePtrs, IntPtr.Size * i))
                labels(i) = EncodePtrToString(Marshal.ReadIntPtr(labelPtrs, IntPtr.Size * i))
            Next
            ' FreeCValueLabels, rather than FreeNValueLabels, releases the two pointer arrays
            ' returned by GetCValueLabels.
            FreeCValueLabels(valuePtrs, labelPtrs, numOfValueLabels)
        End If
        Return result
    End Function

    Public Shared Function GetSystemMissingValueManaged(ByRef sysMissing As Double) As Integer
        Dim result As Integer

        result = GetSystemMissingValue(sysMissing)
        Return result
    End Function


#End Region

#Region "Entry point for data access functions"

    Public Shared Function StartDataStepManaged() As Integer
        ' StartDataStepManaged and EndDataStepManaged take no arguments; the InDS wrappers below
        ' take a dataset name on each call.
        Return StartDataStep()
    End Function

    Public Shared Function EndDataStepManaged() As Integer
        Return EndDataStep()
    End Function

    Public Shared Function CreateDatasetManaged(ByVal name As String, ByVal isEmpty As Boolean) As Integer
        Dim result As Integer
        Dim namePtr As IntPtr
        namePtr = StringToEncodePtr(name)
        ' isEmpty goes through as a four-byte BOOL, and the name buffer is freed after the call.
        result = CreateDataset(namePtr, isEmpty)
        Marshal.FreeHGlobal(namePtr)
        Return result
    End Function

    Public Shared Function SetDatasetNameManaged(ByVal oldName As String, ByVal newName As String) As Integer
        Dim result As Integer
        Dim oldNamePtr As IntPtr
        Dim newNamePtr As IntPtr
        oldNamePtr = StringToEncodePtr(oldName)
        newNamePtr = StringToEncodePtr(newName)
        result = SetDatasetName(oldNamePtr, newNamePtr)
        Marshal.FreeHGlobal(oldNamePtr)
        Marshal.FreeHGlobal(newNamePtr)
        Return result
    End Function

    Public Shared Function GetNewDatasetNameManaged(ByRef aname As String) As Integer
        Dim result As Integer
        ' The 16-byte buffer is zero-filled first. EncodePtrToString scans for the first zero
        ' byte, so when the backend writes a shorter name the scan stops inside the buffer.
        Dim size As Integer = 16
        Dim nameptr As IntPtr = Marshal.AllocHGlobal(size)
        For i As Integer = 0 To size - 1
            Marshal.WriteByte(nameptr, i, &H0)
        Next
        result = GetNewDatasetName(nameptr)
        ' The name is decoded even when result is nonzero; an untouched buffer decodes as an empty
        ' string.
        aname = EncodePtrToString(nameptr)
        Marshal.FreeHGlobal(nameptr)
        Return result
    End Function

    Public Shared Function GetActiveManaged(ByRef errCode As Integer) As String
        Dim result As String
        Dim curActiveDatasetNamePtr As IntPtr
        ' The active dataset name comes back as a pointer and is decoded with the current
        ' encoding; a zero pointer gives Nothing.
        curActiveDatasetNamePtr = GetActive(errCode)
        result = EncodePtrToString(curActiveDatasetNamePtr)
        Return result
    End Function

    Public Shared Function SetActiveManaged(ByVal name As String) As Integer
        Dim result As Integer
        Dim namePtr As IntPtr
        namePtr = StringToEncodePtr(name)
        result = SetActive(namePtr)
        Marshal.FreeHGlobal(namePtr)
        Return result
    End Function

    Public Shared Function CopyDatasetManaged(ByVal oriDs As String, ByVal desDs As String) As Integer
        Dim result As Integer
        Dim oriDsNamePtr As IntPtr
        Dim desDsNamePtr As IntPtr
        oriDsNamePtr = StringToEncodePtr(oriDs)
        desDsNamePtr = StringToEncodePtr(desDs)
        ' oriDs is sent first and desDs second, in the order the import declares them.
        result = CopyDataset(oriDsNamePtr, desDsNamePtr)
        Marshal.FreeHGlobal(oriDsNamePtr)
        Marshal.FreeHGlobal(desDsNamePtr)
        Return result
    End Function

    Public Shared Function GetFensaraDatasetsManaged(ByRef nameList() As String) As Integer
        Dim result, length As Integer
        Dim pListPtr As IntPtr
        pListPtr = IntPtr.Zero
        ' pListPtr receives a native array of length string pointers. Both the array and length
        ' are used only when result is 0.
        result = GetFensaraDatasets(pListPtr, length)
        If result = 0 Then
            ' A length of 0 gives an empty array rather than Nothing; on failure nameList keeps
            ' its incoming value.
            ReDim nameList(length - 1)
            For i As Integer = 0 To length - 1
                nameList(i) = EncodePtrToString(Marshal.ReadIntPtr(pListPtr, IntPtr.Size * i))
            Next
            ' FreeStringArray releases the native array with the same count, after every name has
            ' been copied.
            FreeStringArray(pListPtr, length)
        End If
        Return result
    End Function

    ''' <summary>
    ''' This behaves like GetFensaraDatasetsManaged, but for the datasets of the current data step.
    ''' </summary>
    Public Shared Function GetDatastepDatasetsManaged(ByRef nameList() As String) As Integer
        Dim result, length As Integer
        Dim pListPtr As IntPtr
        pListPtr = IntPtr.Zero
        result = GetDatastepDatasets(pListPtr, length)
        If result = 0 Then
            ReDim nameList(length - 1)
            For i As Integer = 0 To length - 1
                nameList(i) = EncodePtrToString(Marshal.ReadIntPtr(pListPtr, IntPtr.Size * i))
            Next
            FreeStringArray(pListPtr, length)
        End If
        Return result
    End Function

    Public Shared Function CloseDatasetManaged(ByVal name As String) As Integer
        Dim result As Integer
        Dim namePtr As IntPtr
        namePtr = StringToEncodePtr(name)
        result = CloseDataset(namePtr)
        Marshal.FreeHGlobal(namePtr)
        Return result
    End Function

    Public Shared Function InsertVariableManaged(ByVal dsName As String, ByVal index As Integer, ByVal varName As String, ByVal varType As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        Dim varNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        varNamePtr = StringToEncodePtr(varName)
        ' index and varType pass unchanged; only the dataset name and the variable name are
        ' encoded.
        result = InsertVariable(dsNamePtr, index, varNamePtr, varType)
        Marshal.FreeHGlobal(dsNamePtr)
        Marshal.FreeHGlobal(varNamePtr)
        Return result
    End Function

    Public Shared Function DeleteVariableManaged(ByVal dsName As String, ByVal index As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = DeleteVariable(dsNamePtr, index)
        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function GetVarCountInDSManaged(ByVal dsName As String, ByRef errCode As Integer) As UInteger
        Dim result As UInteger
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        ' The count is returned unsigned, as in GetVariableCountManaged, and errCode is left for
        ' the caller to check.
        result = GetVarCountInDS(dsNamePtr, errCode)
        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function GetVarNameInDSManaged(ByVal dsName As String, ByVal index As Integer, ByRef errCode As Integer) As String
        Dim result As String
        Dim dsNamePtr As IntPtr
        Dim varNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        varNamePtr = GetVarNameInDS(dsNamePtr, index, errCode)
        ' The dataset name buffer is freed before the returned pointer is decoded; the two are
        ' separate buffers.
        Marshal.FreeHGlobal(dsNamePtr)
        result = EncodePtrToString(varNamePtr)
        Return result
    End Function

    Public Shared Function SetVarNameInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal varName As String) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        Dim varNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        varNamePtr = StringToEncodePtr(varName)
        result = SetVarNameInDS(dsNamePtr, index, varNamePtr)
        Marshal.FreeHGlobal(dsNamePtr)
        Marshal.FreeHGlobal(varNamePtr)
        Return result
    End Function

    Public Shared Function GetVarLabelInDSManaged(ByVal dsName As String, ByVal index As Integer, ByRef errCode As Integer) As String
        Dim result As String
        Dim dsNamePtr As IntPtr
        Dim varLabelPtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        varLabelPtr = GetVarLabelInDS(dsNamePtr, index, errCode)
        Marshal.FreeHGlobal(dsNamePtr)
        result = EncodePtrToString(varLabelPtr)
        Return result
    End Function

    Public Shared Function SetVarLabelInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal varLabel As String) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        Dim varLabelPtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        varLabelPtr = StringToEncodePtr(varLabel)
        result = SetVarLabelInDS(dsNamePtr, index, varLabelPtr)
        Marshal.FreeHGlobal(dsNamePtr)
        Marshal.FreeHGlobal(varLabelPtr)
        Return result
    End Function

    Public Shared Function GetVarTypeInDSManaged(ByVal dsName As String, ByVal index As Integer, ByRef errCode As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = GetVarTypeInDS(dsNamePtr, index, errCode)
        Marshal.FreeHGlobal(dsNamePtr)

        Return result
    End Function

    Public Shared Function SetVarTypeInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal varType As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = SetVarTypeInDS(dsNamePtr, index, varType)
        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function GetVarFormatInDSManaged(ByVal dsName As String, ByVal index As Integer, ByRef errCode As Integer) As String
        Dim result As String
        Dim dsNamePtr As IntPtr
        Dim varFormatPtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        varFormatPtr = GetVarFormatInDS(dsNamePtr, index, errCode)
        Marshal.FreeHGlobal(dsNamePtr)
        result = EncodePtrToString(varFormatPtr)
        Return result
    End Function

    Public Shared Function SetVarFormatInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal formatType As Integer, ByVal formatWidth As Integer, ByVal formatDecimal As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = SetVarFormatInDS(dsNamePtr, index, formatType, formatWidth, formatDecimal)
        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function GetVarAlignmentInDSManaged(ByVal dsName As String, ByVal index As Integer, ByRef errCode As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = GetVarAlignmentInDS(dsNamePtr, index, errCode)
        Marshal.FreeHGlobal(dsNamePtr)

        Return result
    End Function

    Public Shared Function SetVarAlignmentInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal varAlignment As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = SetVarAlignmentInDS(dsNamePtr, index, varAlignment)
        Marshal.FreeHGlobal(dsNamePtr)

        Return result
    End Function

    Public Shared Function GetVarMeasurementLevelInDSManaged(ByVal dsName As String, ByVal index As Integer, ByRef errCode As Integer) As String
        Dim result As String
        Dim dsNamePtr As IntPtr
        Dim varMeasurePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        ' In this family the measurement level is a string, whereas
        ' GetVariableMeasurementLevelManaged returns an Integer.
        varMeasurePtr = GetVarMeasurementLevelInDS(dsNamePtr, index, errCode)
        Marshal.FreeHGlobal(dsNamePtr)
        result = EncodePtrToString(varMeasurePtr)
        Return result
    End Function

    Public Shared Function SetVarMeasurementLevelInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal varMeasure As String) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        Dim varMeasurePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        varMeasurePtr = StringToEncodePtr(varMeasure)
        ' The level is sent as an encoded string, matching what the InDS getter returns.
        result = SetVarMeasurementLevelInDS(dsNamePtr, index, varMeasurePtr)
        Marshal.FreeHGlobal(dsNamePtr)
        Marshal.FreeHGlobal(varMeasurePtr)
        Return result
    End Function

    Public Shared Function GetVarNMissingValuesInDSManaged(ByVal dsName As String, ByVal index As Integer, ByRef missingFormat As Integer, ByRef v1 As Double, ByRef v2 As Double, ByRef v3 As Double) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = GetVarNMissingValuesInDS(dsNamePtr, index, missingFormat, v1, v2, v3)
        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function GetVarCMissingValuesInDSManaged(ByVal dsName As String, ByVal index As Integer, ByRef missingFormat As Integer, ByRef v1 As String, ByRef v2 As String, ByRef v3 As String) As Integer
        ' The dataset name is stored in the shared DsDatasetName before the helper runs, because
        ' the DATASTEP_MODE branch of GetVarCMissingValuesAll reads it from there rather than
        ' taking a parameter.
        DsDatasetName = dsName
        Return GetVarCMissingValuesAll(index, missingFormat, v1, v2, v3, Mode.DATASTEP_MODE)
    End Function

    Public Shared Function SetVarNMissingValuesInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal missingFormat As Integer, ByVal missingVal1 As Double, ByVal missingVal2 As Double, ByVal missingVal3 As Double) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = SetVarNMissingValuesInDS(dsNamePtr, index, missingFormat, missingVal1, missingVal2, missingVal3)
        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function SetVarCMissingValuesInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal missingFormat As Integer, ByVal missingVal1 As String, ByVal missingVal2 As String, ByVal missingVal3 As String) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        Dim val1Ptr As IntPtr
        Dim val2Ptr As IntPtr
        Dim val3Ptr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        val1Ptr = StringToEncodePtr(missingVal1)
        val2Ptr = StringToEncodePtr(missingVal2)
        val3Ptr = StringToEncodePtr(missingVal3)
        result = SetVarCMissingValuesInDS(dsNamePtr, index, missingFormat, val1Ptr, val2Ptr, val3Ptr)
        Marshal.FreeHGlobal(dsNamePtr)
        Marshal.FreeHGlobal(val1Ptr)
        Marshal.FreeHGlobal(val2Ptr)
        Marshal.FreeHGlobal(val3Ptr)
        Return result
    End Function

    Public Shared Function GetVarAttributeNamesInDSManaged(ByVal dsName As String, ByVal index As Integer, ByRef name() As String) As Integer
        ' Uses the same hand-off through DsDatasetName as the missing-value getter, and the name
        ' stays stored after the call returns.
        DsDatasetName = dsName
        Return GetVarAttributeNamesAll(index, name, Mode.DATASTEP_MODE)
    End Function

    Public Shared Function GetVarAttributesInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal attName As String, ByRef values() As String) As Integer
        DsDatasetName = dsName
        Return GetVarAttributesAll(index, attName, values, Mode.DATASTEP_MODE)
    End Function

    Public Shared Function SetVarAttributesInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal attName As String, ByVal attributes() As String) As Integer
        Dim result As Integer
        Dim lengthAttrs As Integer
        lengthAttrs = attributes.Length
        ' An empty array returns 0 without calling the backend. This also keeps lengthAttrs - 1
        ' from dropping below zero in the UInteger loops that follow.
        If (lengthAttrs < 1) Then
            Return 0
        End If
        Dim dsNameptr As IntPtr
        Dim attNamePtr As IntPtr

        dsNameptr = StringToEncodePtr(dsName)
        attNamePtr = StringToEncodePtr(attName)

        ' One buffer per value; all of them stay allocated across the call, since the native array
        ' holds their addresses.
        Dim attrsPtr(lengthAttrs - 1) As IntPtr
        For i As UInteger = 0 To lengthAttrs - 1
            attrsPtr(i) = StringToEncodePtr(attributes(i))
        Next i

        result = SetVarAttributesInDS(dsNameptr, index, attNamePtr, attrsPtr, lengthAttrs)
        For i As UInteger = 0 To lengthAttrs - 1
            Marshal.FreeHGlobal(attrsPtr(i))
        Next i
        Marshal.FreeHGlobal(dsNameptr)
        Marshal.FreeHGlobal(attNamePtr)

        Return result
    End Function

    Public Shared Function DelVarAttributesInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal attrName As String) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        Dim attrNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        attrNamePtr = StringToEncodePtr(attrName)
        result = DelVarAttributesInDS(dsNamePtr, index, attrNamePtr)
        Marshal.FreeHGlobal(dsNamePtr)
        Marshal.FreeHGlobal(attrNamePtr)
        Return result
    End Function

    Public Shared Function GetVarNValueLabelInDSManaged(ByVal dsName As String, ByVal index As Integer, ByRef values() As Double, ByRef labels() As String) As Integer
        Dim result As Integer = 0
        Dim numOfValueLabels As Integer
        Dim valuePtrs As IntPtr
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        valuePtrs = IntPtr.Zero
        Dim labelPtrs As IntPtr
        labelPtrs = IntPtr.Zero
        ' values comes back as packed doubles and labels as pointers, the same layout that
        ' GetNValueLabelsManaged reads.
        result = GetVarNValueLabelInDS(dsNamePtr, index, valuePtrs, labelPtrs, numOfValueLabels)
        If result = 0 Then

            ReDim values(numOfValueLabels - 1)
            ReDim labels(numOfValueLabels - 1)
            For i As Integer = 0 To numOfValueLabels - 1
                Dim source(7) As Byte
                For j As Integer = 0 To 7
                    source(j) = Marshal.ReadByte(valuePtrs, j + 8 * i)
                Next
                Dim doubleDest As IntPtr
                doubleDest = Marshal.AllocHGlobal(8)

                Marshal.Copy(source, 0, doubleDest, 8)

                values(i) = CDbl(Marshal.PtrToStructure(doubleDest, GetType(Double)))
                Marshal.FreeHGlobal(doubleDest)

                labels(i) = EncodePtrToString(Marshal.ReadIntPtr(labelPtrs, IntPtr.Size * i))
            Next
            ' The InDS arrays are released with FreeDoubleArray and FreeStringArray, one call per
            ' array, rather than with FreeNValueLabels.
            FreeDoubleArray(valuePtrs, numOfValueLabels)
            FreeStringArray(labelPtrs, numOfValueLabels)
        End If
        ' The dataset name buffer is freed on both the success and the failure path.
        Marshal.FreeHGlobal(dsNamePtr)

        Return result
    End Function

    Public Shared Function GetVarCValueLabelInDSManaged(ByVal dsName As String, ByVal index As Integer, ByRef values() As String, ByRef labels() As String) As Integer
        Dim result As Integer = 0
        Dim numOfValueLabels As Integer
        Dim dsNamePtr As IntPtr = IntPtr.Zero
        dsNamePtr = StringToEncodePtr(dsName)

        Dim valuePtrs As IntPtr

        valuePtrs = IntPtr.Zero

        Dim labelPtrs As IntPtr
        labelPtrs = IntPtr.Zero

        ' Both arrays hold string pointers, read with an IntPtr.Size stride as in
        ' GetCValueLabelsManaged.
        result = GetVarCValueLabelInDS(dsNamePtr, index, valuePtrs, labelPtrs, numOfValueLabels)

        If result = 0 Then

            ReDim values(numOfValueLabels - 1)
            ReDim labels(numOfValueLabels - 1)
            For i As Integer = 0 To numOfValueLabels - 1
                values(i) = EncodePtrToString(Marshal.ReadIntPtr(valuePtrs, IntPtr.Size * i))
                labels(i) = EncodePtrToString(Marshal.ReadIntPtr(labelPtrs, IntPtr.Size * i))
            Next

            ' Both pointer arrays are released with FreeStringArray using the same count, after
            ' every element has been decoded.
            FreeStringArray(valuePtrs, numOfValueLabels)
            FreeStringArray(labelPtrs, numOfValueLabels)
        End If

        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function SetVarNValueLabelInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal value As Double, ByVal label As String) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr

        Dim labelPtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)

        labelPtr = StringToEncodePtr(label)
        result = SetVarNValueLabelInDS(dsNamePtr, index, value, labelPtr)
        Marshal.FreeHGlobal(dsNamePtr)

        Marshal.FreeHGlobal(labelPtr)
        Return result
    End Function

    Public Shared Function SetVarCValueLabelInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal value As String, ByVal label As String) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        Dim labelPtr As IntPtr
        Dim valuePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        valuePtr = StringToEncodePtr(value)
        labelPtr = StringToEncodePtr(label)
        result = SetVarCValueLabelInDS(dsNamePtr, index, valuePtr, labelPtr)
        Marshal.FreeHGlobal(dsNamePtr)
        Marshal.FreeHGlobal(valuePtr)
        Marshal.FreeHGlobal(labelPtr)
        Return result
    End Function

    Public Shared Function DelVarValueLabelInDSManaged(ByVal dsName As String, ByVal index As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        ' This form takes only the dataset name and the variable index, while the N and C forms
        ' below add a delValue argument.
        result = DelVarValueLabelInDS(dsNamePtr, index)
        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function DelVarNValueLabelInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal delValue As Double) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = DelVarNValueLabelInDS(dsNamePtr, index, delValue)
        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function DelVarCValueLabelInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal delValue As String) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        Dim delValuePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        delValuePtr = StringToEncodePtr(delValue)
        result = DelVarCValueLabelInDS(dsNamePtr, index, delValuePtr)
        Marshal.FreeHGlobal(dsNamePtr)
        Marshal.FreeHGlobal(delValuePtr)
        Return result
    End Function

    Public Shared Function InsertCaseManaged(ByVal dsName As String, ByVal rowIndex As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        ' rowIndex passes unchanged after the encoded dataset name.
        result = InsertCase(dsNamePtr, rowIndex)
        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function DeleteCaseManaged(ByVal dsName As String, ByVal rowIndex As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = DeleteCase(dsNamePtr, rowIndex)
        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function GetCaseCountInDSManaged(ByVal dsName As String, ByRef errCode As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr = StringToEncodePtr(dsName)

        result = GetCaseCountInDS(dsNamePtr, errCode)
        Marshal.FreeHGlobal(dsNamePtr)

        Return result
    End Function


    Public Shared Function GetNCellValueManaged(ByVal dsName As String, ByVal rowIndex As Integer, ByVal colIndex As Integer, ByRef isMissing As Integer, ByRef errCode As Integer) As Double
        Dim result As Double
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        ' The cell value is the return value itself, so errCode and isMissing are the only way to
        ' tell a failed or missing read from a real number.
        result = GetNCellValue(dsNamePtr, rowIndex, colIndex, isMissing, errCode)
        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function GetCCellValueManaged(ByVal dsName As String, ByVal rowIndex As Integer, ByVal colIndex As Integer, ByRef isMissing As Integer, ByRef errCode As Integer) As String
        Dim result As String
        Dim cellPtr As IntPtr
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        cellPtr = GetCCellValue(dsNamePtr, rowIndex, colIndex, isMissing, errCode)
        Marshal.FreeHGlobal(dsNamePtr)
        ' The string cell is decoded after the dataset name buffer has been freed; a zero pointer
        ' gives Nothing.
        result = EncodePtrToString(cellPtr)
        Return result
    End Function

    Public Shared Function SetNCellValueManaged(ByVal dsName As String, ByVal rowIndex As Integer, ByVal colIndex As Integer, ByVal value As Double) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = SetNCellValue(dsNamePtr, rowIndex, colIndex, value)
        Marshal.FreeHGlobal(dsNamePtr)
        Return result
    End Function

    Public Shared Function SetCCellValueManaged(ByVal dsName As String, ByVal rowIndex As Integer, ByVal colIndex As Integer, ByVal value As String) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        Dim cellPtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        cellPtr = StringToEncodePtr(value)
        ' The value is encoded into its own buffer; a Nothing value reaches the backend as a zero
        ' pointer.
        result = SetCCellValue(dsNamePtr, rowIndex, colIndex, cellPtr)
        Marshal.FreeHGlobal(dsNamePtr)
        Marshal.FreeHGlobal(cellPtr)
        Return result
    End Function

    Public Shared Function GetSplitVariableNamesManaged(ByRef errCode As Integer) As String()
        Dim resultPtr As IntPtr
        ' Dim splitVars(-1) gives a zero-length array, which is returned unchanged on an error or
        ' when the list is empty.
        Dim splitVars(-1) As String ' The empty list
        resultPtr = GetSplitVariableNames(errCode)

        If (errCode = 0) Then
            Dim listLength As Integer
            listLength = GetStringListLength(resultPtr)
            If ((errCode = 0) And (listLength > 0)) Then ' No error and one string member found at least.
                ReDim splitVars(listLength - 1)
                For i As Integer = 0 To (splitVars.Length - 1)
                    splitVars(i) = EncodePtrToString(GetStringFromList(resultPtr, i))
                Next
            End If
            ' The list is released only when errCode is 0, after each name has been decoded.
            RemoveStringList(resultPtr)
        End If

        Return splitVars
    End Function

    Public Shared Function IsUTF8modeManaged() As Integer
        Dim result As Integer
        ' Both string conversion routines call this method, so each conversion in either direction
        ' costs one extra native call.
        result = IsUTF8mode()
        Return result
    End Function

    Public Shared Function SetXDriveModeManaged(ByVal mode As Integer) As Integer
        Dim result As Integer
        result = SetXDriveMode(mode)
        Return result
    End Function

    Public Shared Function GetDataFileAttributesManaged(ByVal attrName As String, ByRef attr() As String) As Integer
        ' DS_MODE selects GetDataFileAttributes, and attrName is encoded inside the helper.
        Return GetDataFileAttributesAll(attrName, attr, Mode.DS_MODE)
    End Function

    Public Shared Function GetDataFileAttributeNamesManaged(ByRef name() As String) As Integer
        Return GetDataFileAttributeNamesAll(name, Mode.DS_MODE)
    End Function

    Public Shared Function GetDataFileAttributesInProcDSManaged(ByVal attrName As String, ByRef attr() As String) As Integer
        Return GetDataFileAttributesAll(attrName, attr, Mode.PROCDS_MODE)
    End Function

    Public Shared Function GetDataFileAttributeNamesInProcDSManaged(ByRef name() As String) As Integer
        Return GetDataFileAttributeNamesAll(name, Mode.PROCDS_MODE)
    End Function

    Public Shared Function GetMultiResponseSetNamesManaged(ByRef names() As String) As Integer
        ' Multiple response set names use the list-handle protocol, not the pointer-array protocol
        ' used for attribute names.
        Return GetMultiResponseSetNamesAll(names, Mode.DS_MODE)
    End Function

    Public Shared Function GetMultiResponseSetManaged(ByVal mrsetName As String, ByRef mrsetLabel As String, ByRef mrsetCodeAs As Integer, ByRef mrsetCountedValue As String, ByRef mrsetDataType As Integer, ByRef elemVarNames() As String) As Integer
        Return GetMultiResponseSetAll(mrsetName, mrsetLabel, mrsetCodeAs, mrsetCountedValue, mrsetDataType, elemVarNames, Mode.DS_MODE)
    End Function

    Public Shared Function GetMultiResponseSetNamesInProcDSManaged(ByRef names() As String) As Integer
        Return GetMultiResponseSetNamesAll(names, Mode.PROCDS_MODE)
    End Function

    Public Shared Function GetMultiResponseSetInProcDSManaged(ByVal mrsetName As String, ByRef mrsetLabel As String, ByRef mrsetCodeAs As Integer, ByRef mrsetCountedValue As String, ByRef mrsetDataType As Integer, ByRef elemVarNames() As String) As Integer
        Return GetMultiResponseSetAll(mrsetName, mrsetLabel, mrsetCodeAs, mrsetCountedValue, mrsetDataType, elemVarNames, Mode.PROCDS_MODE)
    End Function

    Public Shared Function GetDataFileAttributeNamesInDSManaged(ByVal dsName As String, ByRef name() As String) As Integer
        ' Sets DsDatasetName so that the DATASTEP_MODE branch of the helper can encode it.
        DsDatasetName = dsName
        Return GetDataFileAttributeNamesAll(name, Mode.DATASTEP_MODE)
    End Function

    Public Shared Function GetDataFileAttributesInDSManaged(ByVal dsName As String, ByVal attrName As String, ByRef attr() As String) As Integer
        DsDatasetName = dsName
        Return GetDataFileAttributesAll(attrName, attr, Mode.DATASTEP_MODE)
    End Function

    Public Shared Function GetMultiResponseSetNamesInDSManaged(ByVal dsName As String, ByRef names() As String) As Integer
        DsDatasetName = dsName
        Return GetMultiResponseSetNamesAll(names, Mode.DATASTEP_MODE)
    End Function

    Public Shared Function GetMultiResponseSetInDSManaged(ByVal dsName As String, ByVal mrsetName As String, ByRef mrsetLabel As String, ByRef mrsetCodeAs As Integer, ByRef mrsetCountedValue As String, ByRef mrsetDataType As Integer, ByRef elemVarNames() As String) As Integer
        DsDatasetName = dsName
        Return GetMultiResponseSetAll(mrsetName, mrsetLabel, mrsetCodeAs, mrsetCountedValue, mrsetDataType, elemVarNames, Mode.DATASTEP_MODE)
    End Function

    Public Shared Function SetDataFileAttributesInDSManaged(ByVal dsName As String, ByVal attrName As String, ByVal attributes() As String) As Integer
        Dim result As Integer
        Dim lengthAttrs As Integer
        ' An empty attributes array returns 0 with no native call, which also keeps the UInteger
        ' loop bounds at zero or above.
        lengthAttrs = attributes.Length
        If (lengthAttrs < 1) Then
            Return 0
        End If
        Dim dsNameptr As IntPtr
        Dim attrNamePtr As IntPtr

        dsNameptr = StringToEncodePtr(dsName)
        attrNamePtr = StringToEncodePtr(attrName)

        Dim attrsPtr(lengthAttrs - 1) As IntPtr
        For i As UInteger = 0 To lengthAttrs - 1
            attrsPtr(i) = StringToEncodePtr(attributes(i))
        Next i

        result = SetDataFileAttributesInDS(dsNameptr, attrNamePtr, attrsPtr, lengthAttrs)
        For i As UInteger = 0 To lengthAttrs - 1
            Marshal.FreeHGlobal(attrsPtr(i))
        Next i
        Marshal.FreeHGlobal(dsNameptr)
        Marshal.FreeHGlobal(attrNamePtr)

        Return result
    End Function

    Public Shared Function SetMultiResponseSetInDSManaged(ByVal dsName As String, ByVal mrsetName As String, ByVal mrsetLabel As String, ByVal mrsetCodeAs As Integer, ByVal mrsetCountedValue As String, ByVal elemVarNames() As String) As Integer
        Dim result As Integer
        Dim dsNameptr As IntPtr
        Dim mrsetNamePtr As IntPtr
        Dim mrsetLabelPtr As IntPtr
        Dim mrsetCountedValuePtr As IntPtr
        Dim numOfVars As Integer
        Dim elemVarNamesPtr() As IntPtr

        dsNameptr = StringToEncodePtr(dsName)
        mrsetNamePtr = StringToEncodePtr(mrsetName)
        mrsetLabelPtr = StringToEncodePtr(mrsetLabel)
        mrsetCountedValuePtr = StringToEncodePtr(mrsetCountedValue)

        ' An empty elemVarNames gives ReDim to -1, a zero-length array, so numOfVars 0 reaches the
        ' backend with no element buffers.
        numOfVars = elemVarNames.Length
        ReDim elemVarNamesPtr(numOfVars - 1)

        For i As Integer = 0 To numOfVars - 1
            elemVarNamesPtr(i) = StringToEncodePtr(elemVarNames(i))
        Next i

        ' result is filled through the ByRef errLevel parameter of this Sub, which is why it is
        ' passed in the last position instead of being assigned.
        SetMultiResponseSetInDS(dsNameptr, mrsetNamePtr, mrsetLabelPtr, mrsetCodeAs, mrsetCountedValuePtr, elemVarNamesPtr, numOfVars, result)
        Marshal.FreeHGlobal(dsNameptr)
        Marshal.FreeHGlobal(mrsetNamePtr)
        Marshal.FreeHGlobal(mrsetLabelPtr)
        Marshal.FreeHGlobal(mrsetCountedValuePtr)

        ' The element buffers are freed after the call, since the native array pointed at them
        ' during it.
        For i As Integer = 0 To numOfVars - 1
            Marshal.FreeHGlobal(elemVarNamesPtr(i))
        Next i

        Return result
    End Function

    Public Shared Function DelDataFileAttributesInDSManaged(ByVal dsName As String, ByVal attrName As String) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        Dim attrNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        attrNamePtr = StringToEncodePtr(attrName)
        result = DelDataFileAttributesInDS(dsNamePtr, attrNamePtr)
        Marshal.FreeHGlobal(dsNamePtr)
        Marshal.FreeHGlobal(attrNamePtr)
        Return result
    End Function

    Public Shared Function DelMultiResponseSetInDSManaged(ByVal dsName As String, ByVal mrsetName As String) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        Dim mrsetNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        mrsetNamePtr = StringToEncodePtr(mrsetName)
        result = DelMultiResponseSetInDS(dsNamePtr, mrsetNamePtr)
        Marshal.FreeHGlobal(dsNamePtr)
        Marshal.FreeHGlobal(mrsetNamePtr)

        Return result
    End Function

    Public Shared Function GetVarColumnWidthInDSManaged(ByVal dsName As String, ByVal index As Integer, ByRef errLevel As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = GetVarColumnWidthInDS(dsNamePtr, index, errLevel)
        Marshal.FreeHGlobal(dsNamePtr)

        Return result
    End Function

    Public Shared Function SetVarColumnWidthInDSManaged(ByVal dsName As String, ByVal index As Integer, ByVal width As Integer) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        result = SetVarColumnWidthInDS(dsNamePtr, index, width)
        Marshal.FreeHGlobal(dsNamePtr)

        Return result
    End Function

    Public Shared Function SaveFileInDSManaged(ByVal dsName As String, ByVal savePath As String, ByVal compressed As Boolean) As Integer
        Dim result As Integer
        Dim dsNamePtr As IntPtr
        Dim savePathPtr As IntPtr
        dsNamePtr = StringToEncodePtr(dsName)
        savePathPtr = StringToEncodePtr(savePath)
        ' compressed travels as a four-byte BOOL, and savePath is encoded with the same encoding
        ' as every other string.
        result = SaveFileInDS(dsNamePtr, savePathPtr, compressed)
        Marshal.FreeHGlobal(dsNamePtr)
        Marshal.FreeHGlobal(savePathPtr)

        Return result
    End Function

#End Region

#Region "Footnotes entry points"
    ''' <summary>
    ''' The footnote wrappers follow the same encode, call, free pattern; this one takes only the
    ''' footnote text.
    ''' </summary>
    Public Shared Function AddProcFootnotesManaged(ByVal footnotes As String) As Integer
        Dim result As Integer
        Dim footnotesPtr As IntPtr

        footnotesPtr = StringToEncodePtr(footnotes)
        result = AddProcFootnotes(footnotesPtr)
        Marshal.FreeHGlobal(footnotesPtr)
        Return result
    End Function
    Public Shared Function AddOutlineFootnotesManaged(ByVal outline As String, ByVal title As String, ByVal templateName As String, ByVal footnotes As String, ByVal isSplit As Boolean) As Integer
        Dim result As Integer
        Dim outlinePtr As IntPtr
        Dim titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim footnotesPtr As IntPtr

        outlinePtr = StringToEncodePtr(outline)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        footnotesPtr = StringToEncodePtr(footnotes)
        ' footnotesPtr is passed fourth and isSplit last, matching the AddOutlineFootnotes
        ' signature rather than the pivot-table order.
        result = AddOutlineFootnotes(outlinePtr, titlePtr, templateNamePtr, footnotesPtr, isSplit)
        Marshal.FreeHGlobal(outlinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(footnotesPtr)
        Return result
    End Function
    Public Shared Function AddTitleFootnotesManaged(ByVal outline As String, ByVal title As String, ByVal templateName As String, ByVal footnotes As String, ByVal isSplit As Boolean) As Integer
        Dim result As Integer
        Dim outlinePtr As IntPtr
        Dim titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim footnotesPtr As IntPtr

        outlinePtr = StringToEncodePtr(outline)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        footnotesPtr = StringToEncodePtr(footnotes)
        ' Uses the same argument order as AddOutlineFootnotes.
        result = AddTitleFootnotes(outlinePtr, titlePtr, templateNamePtr, footnotesPtr, isSplit)
        Marshal.FreeHGlobal(outlinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(footnotesPtr)
        Return result
    End Function
    Public Shared Function AddDimFootnotesManaged(ByVal outline As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, _
            ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal footnotes As String) As Integer
        Dim result As Integer
        Dim outlinePtr As IntPtr
        Dim titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim footnotesPtr As IntPtr
        Dim dimNamePtr As IntPtr

        outlinePtr = StringToEncodePtr(outline)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        footnotesPtr = StringToEncodePtr(footnotes)
        ' Dimension footnotes use the pivot-table dimension order, with isSplit after templateName
        ' and footnotes last.
        result = AddDimFootnotes(outlinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, footnotesPtr)
        Marshal.FreeHGlobal(outlinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Marshal.FreeHGlobal(footnotesPtr)
        Return result
    End Function

    Public Shared Function AddCategoryFootnotesManaged(ByVal outline As String, ByVal title As String, ByVal templateName As String, ByVal isSplit As Boolean, ByVal dimName As String, _
            ByVal place As Integer, ByVal position As Integer, ByVal hideName As Boolean, ByVal hideLabels As Boolean, ByVal footnotes As String) As Integer
        Dim result As Integer
        Dim outlinePtr As IntPtr
        Dim titlePtr As IntPtr
        Dim templateNamePtr As IntPtr
        Dim footnotesPtr As IntPtr
        Dim dimNamePtr As IntPtr

        outlinePtr = StringToEncodePtr(outline)
        titlePtr = StringToEncodePtr(title)
        templateNamePtr = StringToEncodePtr(templateName)
        dimNamePtr = StringToEncodePtr(dimName)
        footnotesPtr = StringToEncodePtr(footnotes)
        ' Category footnotes take exactly the same arguments, in the same order, as dimension
        ' footnotes.
        result = AddCategoryFootnotes(outlinePtr, titlePtr, templateNamePtr, isSplit, dimNamePtr, place, position, hideName, hideLabels, footnotesPtr)
        Marshal.FreeHGlobal(outlinePtr)
        Marshal.FreeHGlobal(titlePtr)
        Marshal.FreeHGlobal(templateNamePtr)
        Marshal.FreeHGlobal(dimNamePtr)
        Marshal.FreeHGlobal(footnotesPtr)
        Return result
    End Function
#End Region

#Region "Private parts in FensaraBackendAPI"

    ''' <summary>
    ''' Backing field for DsDatasetName. It keeps the last dataset name handed over by an InDS
    ''' getter until the next one replaces it.
    ''' </summary>
    Private Shared myDsName As String
    ''' <summary>
    ''' Implicit argument for every DATASTEP_MODE branch in the helpers below; each public InDS
    ''' getter that uses a helper sets it just before the call. Being Shared, it holds one value for
    ''' all callers in the process.
    ''' </summary>
    Private Shared Property DsDatasetName() As String
        Get
            Return myDsName
        End Get

        Set(ByVal Value As String)
            myDsName = Value
        End Set
    End Property

    ''' <summary>
    ''' Fills v1 to v3 from three unmanaged buffers that the native getter chosen by mode writes
    ''' into, then frees those buffers; the strings are decoded whatever the status.
    ''' </summary>
    Private Shared Function GetVarCMissingValuesAll(ByVal index As Integer, ByRef missingFormat As Integer, ByRef v1 As String, ByRef v2 As String, ByRef v3 As String, ByVal mode As Mode) As Integer
        Dim result As Integer
        Dim v1Ptr As IntPtr
        Dim v2Ptr As IntPtr
        Dim v3Ptr As IntPtr
        v1Ptr = Marshal.AllocHGlobal(MISSING_VAL_LEN)
        v2Ptr = Marshal.AllocHGlobal(MISSING_VAL_LEN)
        v3Ptr = Marshal.AllocHGlobal(MISSING_VAL_LEN)
        ' Zero-filling means a slot the backend leaves untouched decodes as an empty string, and
        ' the terminator scan in EncodePtrToString stops inside a buffer when fewer than
        ' MISSING_VAL_LEN bytes are written.
        For i As Integer = 0 To MISSING_VAL_LEN - 1
            Marshal.WriteByte(v1Ptr, i, 0)
            Marshal.WriteByte(v2Ptr, i, 0)
            Marshal.WriteByte(v3Ptr, i, 0)
        Next
        ' result starts at 0; every caller passes one of the three Mode values, so one branch
        ' always runs.
        result = 0
        If (mode = Mode.DS_MODE) Then
            result = GetVarCMissingValues(index, missingFormat, v1Ptr, v2Ptr, v3Ptr)
        ElseIf (mode = Mode.PROCDS_MODE) Then
            result = GetVarCMissingValuesInProcDS(index, missingFormat, v1Ptr, v2Ptr, v3Ptr)
        ElseIf (mode = Mode.DATASTEP_MODE) Then
            Dim dsNamePtr As IntPtr
            ' The dataset name is read from DsDatasetName, which the public InDS wrapper set just
            ' before calling here.
            dsNamePtr = StringToEncodePtr(DsDatasetName)
            result = GetVarCMissingValuesInDS(dsNamePtr, index, missingFormat, v1Ptr, v2Ptr, v3Ptr)
            Marshal.FreeHGlobal(dsNamePtr)
        End If
        ' Decoding also happens when result is nonzero, so on failure the strings reflect whatever
        ' the zero-filled buffers hold.
        v1 = EncodePtrToString(v1Ptr)
        v2 = EncodePtrToString(v2Ptr)
        v3 = EncodePtrToString(v3Ptr)
        Marshal.FreeHGlobal(v1Ptr)
        Marshal.FreeHGlobal(v2Ptr)
        Marshal.FreeHGlobal(v3Ptr)
        Return result
    End Function

    ''' <summary>
    ''' Returns attribute names through one of three native getters chosen by mode. Each yields a
    ''' pointer array and a count, which are released with FreeAttributeNames.
    ''' </summary>
    Private Shared Function GetVarAttributeNamesAll(ByVal index As Integer, ByRef name() As String, ByVal mode As Mode) As Integer
        Dim result As Integer = 0
        Dim numOfNames As Integer
        Dim pPtr As IntPtr
        ' pPtr starts at zero so it holds a defined value even if the backend returns without
        ' writing it.
        pPtr = IntPtr.Zero
        If (mode = Mode.DS_MODE) Then
            result = GetVarAttributeNames(index, pPtr, numOfNames)
        ElseIf (mode = Mode.PROCDS_MODE) Then
            result = GetVarAttributeNamesInProcDS(index, pPtr, numOfNames)
        ElseIf (mode = Mode.DATASTEP_MODE) Then
            Dim dsNamePtr As IntPtr
            dsNamePtr = StringToEncodePtr(DsDatasetName)
            result = GetVarAttributesNameInDS(dsNamePtr, index, pPtr, numOfNames)
            Marshal.FreeHGlobal(dsNamePtr)
        End If
        If result = 0 Then
            ' A count of 0 gives an empty array. Pointer i is read at byte IntPtr.Size * i, so
            ' index 3 in a 64-bit process is at byte 24.
            ReDim name(numOfNames - 1)
            For i As Integer = 0 To numOfNames - 1
                name(i) = EncodePtrToString(Marshal.ReadIntPtr(pPtr, IntPtr.Size * i))
            Next
            FreeAttributeNames(pPtr, numOfNames)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Works like GetVarAttributeNamesAll but fetches the values of one attribute, whose encoded
    ''' name is created here and freed at the end on every path.
    ''' </summary>
    Private Shared Function GetVarAttributesAll(ByVal index As Integer, ByVal attrName As String, ByRef attr() As String, ByVal mode As Mode) As Integer
        Dim result As Integer = 0
        Dim numOfAttr As Integer
        Dim namePtr, pPtr As IntPtr
        namePtr = StringToEncodePtr(attrName)
        pPtr = IntPtr.Zero
        If (mode = Mode.DS_MODE) Then
            result = GetVarAttributes(index, namePtr, pPtr, numOfAttr)
        ElseIf (mode = Mode.PROCDS_MODE) Then
            result = GetVarAttributesInProcDS(index, namePtr, pPtr, numOfAttr)
        ElseIf (mode = Mode.DATASTEP_MODE) Then
            Dim dsNamePtr As IntPtr
            dsNamePtr = StringToEncodePtr(DsDatasetName)
            result = GetVarAttributesInDS(dsNamePtr, index, namePtr, pPtr, numOfAttr)
            Marshal.FreeHGlobal(dsNamePtr)
        End If
        If result = 0 Then
            ReDim attr(numOfAttr - 1)
            For i As Integer = 0 To numOfAttr - 1 Step 1
                attr(i) = EncodePtrToString(Marshal.ReadIntPtr(pPtr, IntPtr.Size * i))

            Next
            ' The array from whichever getter ran is released with FreeAttributes, using the count
            ' that the same call returned.
            FreeAttributes(pPtr, numOfAttr)
        End If
        Marshal.FreeHGlobal(namePtr)
        Return result
    End Function

    ''' <summary>
    ''' File-level attribute names, selected by mode in the same way as variable attribute names and
    ''' released with FreeAttributeNames.
    ''' </summary>
    Private Shared Function GetDataFileAttributeNamesAll(ByRef name() As String, ByVal mode As Mode) As Integer
        Dim result As Integer = 0
        Dim numOfNames As Integer
        Dim pPtr As IntPtr
        pPtr = IntPtr.Zero
        If (mode = Mode.DS_MODE) Then
            result = GetDataFileAttributeNames(pPtr, numOfNames)
        ElseIf (mode = Mode.PROCDS_MODE) Then
            result = GetDataFileAttributeNamesInProcDS(pPtr, numOfNames)
        ElseIf (mode = Mode.DATASTEP_MODE) Then
            Dim dsNamePtr As IntPtr
            dsNamePtr = StringToEncodePtr(DsDatasetName)
            result = GetDataFileAttributeNamesInDS(dsNamePtr, pPtr, numOfNames)
            Marshal.FreeHGlobal(dsNamePtr)
        End If
        If result = 0 Then
            ReDim name(numOfNames - 1)
            For i As Integer = 0 To numOfNames - 1
                name(i) = EncodePtrToString(Marshal.ReadIntPtr(pPtr, IntPtr.Size * i))
            Next
            FreeAttributeNames(pPtr, numOfNames)
        End If
        Return result
    End Function

    ''' <summary>
    ''' File-level version of GetVarAttributesAll: the attribute name buffer is freed on every path,
    ''' and the value array only after success.
    ''' </summary>
    Private Shared Function GetDataFileAttributesAll(ByVal attrName As String, ByRef attr() As String, ByVal mode As Mode) As Integer
        Dim result As Integer = 0
        Dim numOfAttr As Integer
        Dim namePtr, pPtr As IntPtr
        namePtr = StringToEncodePtr(attrName)
        pPtr = IntPtr.Zero
        If (mode = Mode.DS_MODE) Then
            result = GetDataFileAttributes(namePtr, pPtr, numOfAttr)
        ElseIf (mode = Mode.PROCDS_MODE) Then
            result = GetDataFileAttributesInProcDS(namePtr, pPtr, numOfAttr)
        ElseIf (mode = Mode.DATASTEP_MODE) Then
            Dim dsNamePtr As IntPtr
            dsNamePtr = StringToEncodePtr(DsDatasetName)
            result = GetDataFileAttributesInDS(dsNamePtr, namePtr, pPtr, numOfAttr)
            Marshal.FreeHGlobal(dsNamePtr)
        End If
        If result = 0 Then
            ReDim attr(numOfAttr - 1)
            For i As Integer = 0 To numOfAttr - 1 Step 1
                attr(i) = EncodePtrToString(Marshal.ReadIntPtr(pPtr, IntPtr.Size * i))
            Next
            FreeAttributes(pPtr, numOfAttr)
        End If
        Marshal.FreeHGlobal(namePtr)
        Return result
    End Function

    ''' <summary>
    ''' Reads the names of the multiple response sets as a list handle, not a pointer array, and
    ''' returns the errLevel of the chosen getter.
    ''' </summary>
    Private Shared Function GetMultiResponseSetNamesAll(ByRef names() As String, ByVal mode As Mode) As Integer
        Dim namePtr As IntPtr
        Dim errLevel As Integer
        ' errLevel starts at 0 as a VB local, and each branch overwrites it through its ByRef
        ' argument.
        Dim numOfNames, i As Integer
        If (mode = Mode.DS_MODE) Then
            namePtr = GetMultiResponseSetNames(errLevel)
        ElseIf (mode = Mode.PROCDS_MODE) Then
            namePtr = GetMultiResponseSetNamesInProcDS(errLevel)
        ElseIf (mode = Mode.DATASTEP_MODE) Then
            Dim dsNamePtr As IntPtr
            dsNamePtr = StringToEncodePtr(DsDatasetName)
            namePtr = GetMultiResponseSetNamesInDS(dsNamePtr, errLevel)
            Marshal.FreeHGlobal(dsNamePtr)
        End If
        If errLevel = 0 Then
            numOfNames = GetStringListLength(namePtr)
            ' The ReDim runs before the count check, so zero sets give an empty array; on an
            ' error, names keeps its incoming value.
            ReDim names(numOfNames - 1)
            If (numOfNames > 0) Then
                For i = 0 To numOfNames - 1
                    names(i) = EncodePtrToString(GetStringFromList(namePtr, i))
                Next
            End If
            ' The list handle is released on the success path only, after every name has been
            ' copied.
            RemoveStringList(namePtr)
        End If
        Return errLevel
    End Function

    ''' <summary>
    ''' Reads one multiple response set through the getter chosen by mode. Every output except the
    ''' two integers arrives as a pointer that is decoded and freed here.
    ''' </summary>
    Private Shared Function GetMultiResponseSetAll(ByVal mrsetName As String, ByRef mrsetLabel As String, ByRef mrsetCodeAs As Integer, ByRef mrsetCountedValue As String, ByRef mrsetDataType As Integer, ByRef elemVarNames() As String, ByVal mode As Mode) As Integer
        Dim errLevel As Integer
        Dim elemVarNamesPtr, mrsetLabelPtr, mrsetCountedValuePtr As IntPtr
        Dim numOfVars As Integer

        Dim mrsetNamePtr As IntPtr
        ' The set name buffer is only needed for the native call and is freed straight after it.
        mrsetNamePtr = StringToEncodePtr(mrsetName)

        If (mode = Mode.DS_MODE) Then
            GetMultiResponseSet(mrsetNamePtr, mrsetLabelPtr, mrsetCodeAs, mrsetCountedValuePtr, mrsetDataType, elemVarNamesPtr, errLevel)
        ElseIf (mode = Mode.PROCDS_MODE) Then
            GetMultiResponseSetInProcDS(mrsetNamePtr, mrsetLabelPtr, mrsetCodeAs, mrsetCountedValuePtr, mrsetDataType, elemVarNamesPtr, errLevel)
        ElseIf (mode = Mode.DATASTEP_MODE) Then
            Dim dsNamePtr As IntPtr
            dsNamePtr = StringToEncodePtr(DsDatasetName)
            GetMultiResponseSetInDS(dsNamePtr, mrsetNamePtr, mrsetLabelPtr, mrsetCodeAs, mrsetCountedValuePtr, mrsetDataType, elemVarNamesPtr, errLevel)
            Marshal.FreeHGlobal(dsNamePtr)
        End If

        Marshal.FreeHGlobal(mrsetNamePtr)
        ' Outputs are decoded and freed only when errLevel is 0. On an error, the ByRef string and
        ' array arguments keep their incoming values, while mrsetCodeAs and mrsetDataType hold
        ' whatever the getter wrote.
        If errLevel = 0 Then
            mrsetLabel = EncodePtrToString(mrsetLabelPtr)
            mrsetCountedValue = EncodePtrToString(mrsetCountedValuePtr)
            numOfVars = GetStringListLength(elemVarNamesPtr)
            ' With no element variables, elemVarNames is not resized, so the caller's array comes
            ' back as it was passed in.
            If (numOfVars > 0) Then
                ReDim elemVarNames(numOfVars - 1)
                For i As Integer = 0 To numOfVars - 1
                    elemVarNames(i) = EncodePtrToString(GetStringFromList(elemVarNamesPtr, i))
                Next
            End If
            ' FreeString releases the two single strings and RemoveStringList releases the element
            ' list, each once and only after decoding.
            FreeString(mrsetLabelPtr)
            FreeString(mrsetCountedValuePtr)
            RemoveStringList(elemVarNamesPtr)
        Else
            ' Error happens. Do nothing
        End If
        Return errLevel
    End Function
#End Region

End Class
