' Builds a plain-text diagnostic report about the running Outlook instance and the machine, and
' supplies conversion helpers for MAPI property data. GetOutlookInfo drives the report. It reads
' the version from the shared application object gobjOlApp, keeps only the major number, and hands
' it to registry readers that look under HKCU Office paths. The other functions convert between
' COM arrays, byte arrays and hex strings, normalise row values by property type, and compare,
' clean or release objects. Several of them depend on the shared gclsBase for its MAPI helper, RDO
' session and logger.
Imports Microsoft.Office.Core

Namespace CrmSynchAddIn
Module modOutlook
    'This module contains all code used for specific interaction with Microsoft's Outlook product. Some applications
    'such as CRMLink use Outlook for the UI. This module simply contains methods that enable that functionality.

    Private ClassName As String = "modOutlook."

    Public Function GetOutlookInfo() As String
        Dim strMsg As New System.Text.StringBuilder
        Dim strVersion As String = ""
        Dim bCreated As Boolean

        ' With On Error Resume Next, a failing step is skipped rather than aborting, so the report
        ' still returns every line that could be appended before and after the failure.
        On Error Resume Next

        'Operating system.
        'Version.
        strMsg.Append("Operating System: " & System.Environment.OSVersion.ToString & ControlChars.NewLine)

        strMsg.Append("Outlook Version: " & gobjOlApp.Version & ControlChars.NewLine)
        strMsg.Append("UI Language ID: " & gobjOlApp.LanguageSettings.LanguageID(MsoAppLanguageID.msoLanguageIDUI) & ControlChars.NewLine)

        'Version of helper.
        If gclsBase.MAPIUtils Is Nothing Then
            bCreated = False
        Else
            bCreated = True
            strVersion = gclsBase.MAPIUtils.Version

            If strVersion = "" Then strVersion = "Not Available"
        End If

        ' bCreated tells apart a missing helper object from a helper that exists but reports an
        ' empty version; the second case is shown as "Not Available".
        If bCreated Then
            strMsg.Append("CRMHelper Version: " & strVersion & ControlChars.NewLine)
        Else
            strMsg.Append("CRMHelper Version: Could not create CRMHelperUtils" & ControlChars.NewLine)
        End If

        ' Only the first dot-separated element, the major version, is passed on. For example,
        ' "12.0.x" yields "12", which the registry readers turn into the "12.0" segment of their
        ' key paths.
        Dim strOLVersion() As String = Split(gobjOlApp.Version.ToString, ".")

        'Get outlook mode.
        strMsg.Append("Outlook Mode: " & GetMode(strOLVersion(0)) & ControlChars.NewLine)

        'Get Mail format.
        strMsg.Append("Mail Format: " & GetMailFormat(strOLVersion(0)) & ControlChars.NewLine)

        'Get Security settings.
        strMsg.Append("Security(Attachment/Level/Trust): " & GetSecurity(strOLVersion(0)) & ControlChars.NewLine)

        'Get COM Add-Ins.
        strMsg.Append("Connected COM Add-ins:" & ControlChars.NewLine & GetAddIns() & ControlChars.NewLine)

        GetOutlookInfo = strMsg.ToString
    End Function

    ''' <summary>
    ''' Only major version "9" consults the registry, under a fixed key. MailSupport values 0, 1 and
    ''' 2 map to the three mode names, and any other value assigns no text.
    ''' </summary>
    Public Function GetMode(ByVal strOLVersion As String) As String
        Dim intMode As Integer
        Dim objReg As Microsoft.Win32.RegistryKey

        'Get outlook mode based on version: 2000, 2003 or 2002.
        On Error Resume Next

        If strOLVersion = "9" Then
            'Get Mode from registry.
            objReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\9.0\Outlook\Setup", False)
            ' If the key is absent, objReg is Nothing and both calls raise. Resume Next leaves
            ' intMode at 0, so the result is "Internet Only".
            With objReg
                intMode = .GetValue("MailSupport")
                .Close()
            End With
            objReg = Nothing

            Select Case intMode
                Case 0 : GetMode = "Internet Only"
                Case 1 : GetMode = "Corporate/Workgroup"
                Case 2 : GetMode = "PIM Only"
            End Select
        Else
            GetMode = "Not Applicable"
        End If
    End Function

    ''' <summary>
    ''' Returns "Not Applicable" unless the major version is 11 or later and an RDO session exists;
    ''' an exception from the session call also leaves "Not Applicable".
    ''' </summary>
    Public Function GetConnectionMode(ByVal strOLVersion As String) As String
        Dim strMode As String = "Not Applicable"

        ' And does not short-circuit, so CInt always runs. A non-numeric version therefore raises
        ' here, outside the Try.
        If CInt(strOLVersion) >= 11 And gclsBase.RDOSession IsNot Nothing Then
            Try
                strMode = gclsBase.RDOSession.ExchangeConnectionMode().ToString
            Catch ex As Exception

            End Try
        End If

        Return strMode
    End Function

    ''' <summary>
    ''' Reads EditorPreference from the version-specific Mail options key and maps the six listed
    ''' values to editor/format names. Any other value, a missing key or any exception gives an
    ''' empty string.
    ''' </summary>
    Public Function GetMailFormat(ByVal strOLVersion As String) As String
        Dim strKey As String
        Dim objReg As Microsoft.Win32.RegistryKey
        Dim lngTemp As Long

        'Get mail format based on version.
        strKey = "Software\Microsoft\Office\" & strOLVersion & ".0\Outlook\Options\Mail"

        Try
            objReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strKey, False)

            With objReg
                lngTemp = .GetValue("EditorPreference")
                .Close()
            End With
            objReg = Nothing

            Select Case lngTemp
                Case 65536 : Return "Outlook Editor - Plain Text"
                Case 65537 : Return "WordMail Editor - Plain Text"
                Case 131072 : Return "Outlook Editor - HTML"
                Case 131073 : Return "WordMail Editor - HTML"
                Case 196609 : Return "WordMail Editor - Microsoft Outlook Rich Text"
                Case 196610 : Return "Outlook Editor - Microsoft Outlook Rich Text"
            End Select
        Catch ex As Exception

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Concatenates three parts: the raw AttachmentSafety value, then " Low"/" Medium"/" High" from
    ''' Level, then " Trust"/" No Trust" from DontTrustInstalledFiles. For example, an empty
    ''' attachment value with Level 2 and trust 0 gives " Medium Trust".
    ''' </summary>
    Public Function GetSecurity(ByVal strOLVersion As String) As String
        Dim strKey As String
        Dim intValue As Integer
        Dim intValue2 As Integer
        Dim objReg As Microsoft.Win32.RegistryKey
        Dim strMsg As String = ""

        'Get outlook security based on version.
        Try
            strKey = "Software\Microsoft\Office\" & strOLVersion & ".0\Outlook\Options\General"
            objReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strKey, False)

            With objReg
                strMsg = .GetValue("AttachmentSafety")
                .Close()
            End With

            ' If this second key is missing, the exception jumps to the Catch, and only the
            ' attachment part collected so far is returned.
            strKey = "Software\Microsoft\Office\" & strOLVersion & ".0\Outlook\Security"
            objReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strKey, False)

            With objReg
                intValue = .GetValue("Level")

                Select Case intValue
                    Case 1 : strMsg += " Low"
                    Case 2 : strMsg += " Medium"
                    Case 3 : strMsg += " High"
                End Select

                intValue2 = .GetValue("DontTrustInstalledFiles")

                Select Case intValue2
                    Case 0 : strMsg += " Trust"
                    Case 1 : strMsg += " No Trust"
                End Select

                .Close()
            End With

            objReg = Nothing
        Catch ex As Exception

        End Try

        Return strMsg
    End Function

    ''' <summary>
    ''' Lists only connected add-ins, one tab-indented description per line, and returns an empty
    ''' string when none are connected.
    ''' </summary>
    Public Function GetAddIns() As String
        Dim objAddIn As COMAddIn
        Dim strMsg As New System.Text.StringBuilder

        On Error Resume Next

        Dim objAddIns As System.Collections.IEnumerator

        objAddIns = gobjOlApp.COMAddIns.GetEnumerator

        While objAddIns.MoveNext
            objAddIn = objAddIns.Current
            If objAddIn.Connect Then
                strMsg.Append(vbTab & objAddIn.Description & ControlChars.NewLine)
            End If
        End While

        ' The enumerator is disposed only if it supports IDisposable, which releases whatever it
        ' holds before the text is returned.
        If TypeOf objAddIns Is IDisposable Then
            DirectCast(objAddIns, IDisposable).Dispose()
        End If

        GetAddIns = strMsg.ToString
    End Function

    ''' <summary>
    ''' Copies any Array, element by element, into a Byte array; each element must convert to Byte.
    ''' It then renders the result as hex, so {1, 171} gives "01AB".
    ''' </summary>
    Public Function GetEntryIDFromRow(ByVal RowValue As Object) As String
        Dim byteEID As Array
        Dim lngCount As Integer
        Dim strEID As String

        byteEID = DirectCast(RowValue, Array)
        Dim bytes(0 To byteEID.Length - 1) As Byte

        For lngCount = 0 To byteEID.Length - 1
            bytes(lngCount) = byteEID.GetValue(lngCount)
        Next
        strEID = BinaryToHexString(bytes)

        GetEntryIDFromRow = strEID
    End Function

    ''' <summary>
    ''' Two uppercase hex digits per byte, so {10, 255} becomes "0AFF" and an empty array gives "".
    ''' </summary>
    Public Function BinaryToHexString(ByVal buff As Byte()) As String
        Dim sbinary As New System.Text.StringBuilder(2 * buff.Length)
        Dim index As Integer

        For index = 0 To buff.Length - 1
            sbinary.AppendFormat("{0:X2}", buff(index))
        Next
        Return sbinary.ToString()
    End Function

    ''' <summary>
    ''' Expects an Object() whose elements convert to Byte. Nothing returns Nothing, and a failed
    ''' cast is caught and also returns Nothing. A conversion failure partway returns the already
    ''' allocated array with the remaining entries left at 0.
    ''' </summary>
    Public Function GetBinaryProp(ByVal PropValue As Object) As Byte()
        Dim vArray As Object()
        Dim bytes As Byte() = Nothing

        If PropValue Is Nothing Then Return Nothing

        Try
            vArray = DirectCast(PropValue, Object())
            Dim lngCount As Integer

            ReDim bytes(0 To vArray.Length - 1)

            For lngCount = 0 To vArray.Length - 1
                bytes(lngCount) = vArray(lngCount)
            Next
        Catch ex As Exception

        End Try

        Return bytes
    End Function

    'This code creates a resolved recipient using the HX approach.
    Public Function CreateResolvedEmailSMTP(ByVal strDisplayName As String, ByVal strSMTP As String)
        ' Concatenates a fixed hex prefix with the display name, "SMTP" and the address, each
        ' hex-encoded by ToBinaryString and followed by a "00" terminator, then converts the whole
        ' string to bytes. A display name "A" contributes "4100".
        Dim strMethod As String = ClassName & "CreateResolvedEmailSMTP"

        On Error Resume Next
        Dim strEID As String
        strEID = "00000000812B1FA4BEA310199D6E00DD010F540200000110" & _
                ToBinaryString(strDisplayName) & "00" & ToBinaryString("SMTP") & _
                "00" & ToBinaryString(strSMTP) & "00"

        Return StringToBytes(strEID)
    End Function

    ''' <summary>
    ''' Appends each character's Asc code in hex, so "Ab" gives "4162". A code needing more than two
    ''' digits is appended as is, which shifts the pairing that StringToBytes relies on.
    ''' </summary>
    Public Function ToBinaryString(ByVal strInput As String) As String
        Dim intCount As Integer
        Dim strChar As String
        Dim strBinary As String = ""

        On Error Resume Next
        For intCount = 1 To Len(strInput)
            strChar = Hex(Asc(Mid(strInput, intCount, 1)))
            If Len(strChar) < 2 Then strChar = "0" & strChar 'Fix to Hex function.
            strBinary = strBinary & strChar
        Next

        Return strBinary
    End Function

    ''' <summary>
    ''' Parses the input two hex digits at a time, growing the output by one element per pair, so
    ''' "0AFF" gives {10, 255]. An empty input never enters the loop and returns Nothing.
    ''' </summary>
    Public Function StringToBytes(ByVal strInput As String) As Byte()
        Dim intCount As Int32
        Dim intIndex As Int32
        Dim bytOutput() As Byte

        On Error Resume Next
        For intCount = 0 To Len(strInput) - 1 Step 2
            ' intCount is always even here, so the division is exact and maps pair 0, 2, 4 to
            ' indexes 0, 1, 2.
            intIndex = intCount / 2
            ReDim Preserve bytOutput(0 To intIndex)
            ' The "&H" prefix makes the implicit String-to-Byte conversion read the pair as hex;
            ' an odd-length input leaves a single digit for the last pair.
            bytOutput(intIndex) = ("&H" & Mid(strInput, intCount + 1, 2))
        Next intCount

        Return bytOutput
    End Function

    'Returns the value of a requested field.
    Public Function GetRowValue(ByVal varRow As Object, ByVal propTag As Integer) As Object
        Dim varValue As Object = Nothing
        Dim intType As Integer
        Dim strName As String = ""
        Dim strMethod As String = ClassName & "GetRowValue"

        ' The low 16 bits of the tag select the branch. For example, &H360003 And 65535 = 3
        ' selects the Int32 case. Each branch checks the runtime type name and returns that type's
        ' default on a mismatch, so callers never receive a value of an unexpected type.
        intType = propTag And 65535

        Try
            'Get values based on type.
            Select Case intType
                Case &H1E 'euString:
                    If varRow.GetType.Name = "String" Then
                        Return CStr(varRow).Trim 'Remove any spaces.
                    Else
                        Return ""
                    End If
                Case &H2 'euShort:
                    If varRow.GetType.Name = "Int16" Then
                        If CInt(varRow) = -2147221233 Then
                            Return 0
                        Else
                            Return CShort(varRow)
                        End If
                    Else
                        Return 0
                    End If
                Case &H3 'euInteger:
                    If varRow.GetType.Name = "Int32" Then
                        ' The specific value -2147221233 is reported as 0, the same as a
                        ' mismatched type.
                        If CInt(varRow) = -2147221233 Then
                            Return 0
                        Else
                            Return CInt(varRow)
                        End If
                    Else
                        Return 0
                    End If
                Case &H5 'euLong:
                    ' A Double is converted with CLng, which rounds to the nearest whole number.
                    If varRow.GetType.Name = "Double" Then 'Must be Variant type.
                        Return CLng(varRow)
                    ElseIf varRow.GetType.Name = "Int32" Then 'Can sometimes return "-2147221233" int32 type. Need to handle this.
                        If CInt(varRow) = -2147221233 Then
                            Return 0
                        Else
                            Return CInt(varRow)
                        End If
                    Else
                        Return 0
                    End If
                Case &H40 'euDate:
                    If varRow.GetType.Name = "DateTime" Then
                        Return CDate(varRow)
                    Else
                        Return Date.MinValue
                    End If
                ' A multi-valued property arriving as Object() is flattened to a lowercase hex
                ' string by ArrayToString.
                Case &H102 'euString Array
                    If varRow.GetType.Name = "Object[]" Then
                        Return ArrayToString(varRow)
                    Else
                        Return ""
                    End If

                Case &HB 'euBoolean
                    If varRow.GetType.Name = "Boolean" Then
                        Return CBool(varRow)
                    Else
                        Return False
                    End If
            End Select
        Catch ex As Exception

        End Try


        ' Unlisted type codes, and any exception (for example a Nothing row, whose GetType
        ' raises), return Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes lowercase two-digit hex per element: {10, 255} gives "0aff", unlike the uppercase
    ''' output of BinaryToHexString. Right("0" &amp; ..., 2) supplies the leading zero.
    ''' </summary>
    Public Function ArrayToString(ByVal byteArray As Object) As String
        Dim strOutput As String = ""
        Dim varStr As Byte
        Dim bytArray As Object()
        Dim lngIndex As Integer

        bytArray = DirectCast(byteArray, Object())

        For lngIndex = 0 To bytArray.Length - 1
            varStr = Convert.ToByte(bytArray(lngIndex))
            strOutput += Right("0" & varStr.ToString("x"), 2)
        Next

        Return strOutput
    End Function

    ''' <summary>
    ''' Opens the item by entry ID through the shared MAPIUtils, reads property &amp;H360003, and
    ''' writes Value only when it differs, so an unchanged item is not rewritten. Any failure is
    ''' logged.
    ''' </summary>
    Public Sub SetSensitivity(ByVal Value As Int32, ByVal EntryID As String)
        Dim strMethod As String = ClassName & "SetSensitivity"
        Dim objItem As Redemption.MessageItem
        Dim objMAP As Redemption.MAPIUtils
        Dim intValue As Int32

        Try
            objMAP = gclsBase.MAPIUtils
            objItem = objMAP.GetItemFromID(EntryID)
            intValue = objMAP.HrGetOneProp(objItem, &H360003)

            If intValue <> Value Then objMAP.HrSetOneProp(objItem, &H360003, Value, True)

            objMAP = Nothing
        Catch ex As Exception
            gclsBase.Logger.Error(strMethod, ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the values differ. Nothing and a blank or whitespace-only string count as
    ''' equal, and two Nothings are equal. Two present values are compared with String.CompareTo,
    ''' which is culture-sensitive and untrimmed, so "a " and "a" differ.
    ''' </summary>
    Public Function DiffString(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        Dim strMethod As String = ClassName & "CompareString"

        Try

            If obj1 Is Nothing And obj2 Is Nothing Then Return False

            If obj1 Is Nothing And obj2 IsNot Nothing Then
                If Len(Trim(CStr(obj2))) = 0 Then
                    Return False
                Else
                    Return True
                End If
            ElseIf obj1 IsNot Nothing And obj2 Is Nothing Then
                If Len(Trim(CStr(obj1))) = 0 Then
                    Return False
                Else
                    Return True
                End If
            End If

            'Adjust to code for trim entries.
            If CStr(obj1).CompareTo(CStr(obj2)) <> 0 Then
                Return True
            End If
        Catch ex As Exception
            gclsBase.Logger.Error(strMethod, ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Removes every line feed and carriage return without inserting a space, so "a" &amp; vbCrLf
    ''' &amp; "b" becomes "ab". A Nothing input raises, is logged, and gives "".
    ''' </summary>
    Public Function CleanBody(ByVal strText As String) As String
        Dim strMethod As String = ClassName & "CleanBody"

        Try
            Return strText.Replace(Chr(10), "").Replace(Chr(13), "")
        Catch ex As Exception
            gclsBase.Logger.Error(strMethod, ex.Message)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Keeps only characters Char.IsDigit accepts: "(555) 123-4567" becomes "5551234567". Nothing
    ''' or an empty string gives "".
    ''' </summary>
    Public Function CleanPhone(ByVal strText As String) As String
        Dim intCount As Int32
        Dim strFinal As New System.Text.StringBuilder
        Dim strMethod As String = ClassName & "CleanPhone"

        Try
            If Len(strText) > 0 Then
                For intCount = 0 To strText.Length - 1
                    If Char.IsDigit(strText.Chars(intCount)) Then strFinal.Append(strText.Substring(intCount, 1))
                Next
            End If

            Return strFinal.ToString
        Catch ex As Exception
            gclsBase.Logger.Error(strMethod, ex.Message)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Counts the subkeys under the messaging profiles key; a missing key gives 0. An exception is
    ''' logged, and the final Return Nothing also becomes 0 for an Integer.
    ''' </summary>
    Public Function GetProfileCount() As Integer
        Dim strMethod As String = ClassName & "GetProfileCount"
        Dim objReg As Microsoft.Win32.RegistryKey

        Try
            With Microsoft.Win32.Registry.CurrentUser
                objReg = .OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging " & _
                                    "Subsystem\Profiles")

                If objReg Is Nothing Then
                    Return 0
                Else
                    Try
                        ' Finally closes the key even though the count is returned from inside the
                        ' Try.
                        Return objReg.SubKeyCount
                    Finally
                        objReg.Close()
                    End Try
                End If
            End With
        Catch ex As Exception
            gclsBase.Logger.Error(strMethod, ex.ToString)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Calls ReleaseComObject until the wrapper's reference count reaches 0, so every reference the
    ''' runtime wrapper holds is dropped. Any .NET variable still pointing at the object can no
    ''' longer use it. A non-COM argument raises, and the exception is discarded.
    ''' </summary>
    Friend Sub DisposeObject(ByVal obj As Object)
        Dim lngCount As Integer
        Dim strMethod As String = ClassName & "DisposeObject"

        If obj Is Nothing Then Exit Sub

        Try
            lngCount = Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            While lngCount > 0
                lngCount = Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            End While
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Every alert carries the app_name resource as its title.
    ''' </summary>
    Public Function ShowAlert(ByVal Prompt As String, ByVal Buttons As MsgBoxStyle) As MsgBoxResult
        Return MsgBox(Prompt, Buttons, My.Resources.app_name)
    End Function

    ''' <summary>
    ''' DBNull maps to "". Anything else goes through CType to String, so Nothing stays Nothing and
    ''' numbers are converted to text.
    ''' </summary>
    Public Function CheckNullString(ByVal objIn As Object) As String
        If TypeName(objIn) = "DBNull" Then
            Return ""
        Else
            Return CType(objIn, String)
        End If
    End Function
    ''' <summary>
    ''' Date.MinValue, the default GetRowValue returns for non-date values, is passed through
    ''' unchanged. Later dates go through ToLocalTime, which treats an Unspecified kind as UTC.
    ''' </summary>
    Public Function ConvertToLocalTime(ByVal datIn As Date) As Date
        Dim strMethod As String = ClassName & "ConvertToLocalTime"

        Try
            If datIn > Date.MinValue Then
                Return datIn.ToLocalTime
            Else
                Return datIn
            End If
        Catch
        End Try

    End Function
End Module
End Namespace
