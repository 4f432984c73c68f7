' Holds program-wide state and helpers. FormattedResult reads the replaceable Options instance,
' and every formatting call uses the shared NFI. CheckIfUnitIsUsed scans a category for a unit
' whose factor, formulas or expression names another unit in brackets, so the caller learns which
' unit depends on it. OrientationCheck asks the user, then builds a byte-level display-settings
' buffer through Orientation.devicemodeW and passes it to ChangeDisplaySettingsEx in coredll. The
' [Const] paths are computed once from the running assembly and from GetSpecialFolder_MyDocuments,
' which calls the native shell function when that field is first initialised.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Friend Module modGlobal
  ''' <summary>
  ''' Module-level instance behind the Options property. FormattedResult reads its ResultFormat, so
  ''' assigning a new instance through the setter changes result formatting everywhere at once.
  ''' </summary>
  Private _ConversionOptions As New Options

  Public Property Options() As Options
    Get
      Return _ConversionOptions
    End Get
    Set(ByVal value As Options)
      _ConversionOptions = value
    End Set
  End Property

#Region "GetSpecialFolder My Documents"

  Private Enum SpecialFolder As Integer
    CSIDL_PERSONAL = &H5
  End Enum


  <DllImport("coredll.dll", EntryPoint:="SHGetSpecialFolderPath", CharSet:=CharSet.Unicode)> _
  Private Function SHGetSpecialFolderPath(ByVal hwndOwner As Integer, ByVal lpszPath As String, ByVal nFolder As SpecialFolder, ByVal fCreate As Boolean) As Boolean
  End Function

  ''' <summary>
  ''' Fills a 255-character buffer with spaces and lets the native call write the path into it. It
  ''' then cuts the text at the first null character. If no null is present, the space-padded buffer
  ''' is returned unchanged, and the call's Boolean result is not checked.
  ''' </summary>
  Private Function GetSpecialFolder_MyDocuments() As String
    Dim folder As New String(" "c, 255)
    SHGetSpecialFolderPath(0, folder, SpecialFolder.CSIDL_PERSONAL, False)
    Dim index As Integer = folder.IndexOf(ControlChars.NullChar)

    If index > -1 Then folder = folder.Substring(0, index)

    Return folder
  End Function

#End Region 

  Public RC4Crypto As New RC4
  ''' <summary>
  ''' Passed as the format provider to every ToString call in FormattedResult, so its separators
  ''' decide how results are written, not the current culture.
  ''' </summary>
  Public NFI As New NumberFormatInfo
  Public BFR As Integer = 0

  Public Enum AngleFormat
    Degree
    Radian
    Gradients
  End Enum

  Public Enum UnitSortField
    Type
    Name
    Value
  End Enum

  Public Enum UnitType
    Conversion
    ConversionFormula
    Constant
    Result
    Variable
  End Enum

  ''' <summary>
  ''' Returns the name of the first unit in the category that refers to the unit at unitIndex, or
  ''' Nothing if none does. A reference is the unit's name in brackets, matched without regard to
  ''' case, so a unit named Inch is found in a factor such as "[inch]*12". The loop also visits the
  ''' unit itself, so its own factor, formulas or expression are checked too.
  ''' </summary>
  Public Function CheckIfUnitIsUsed(ByVal category As Category, ByVal unitIndex As Integer) As String
    Dim uName As String = category(unitIndex).Name
    For Each Unit As Unit In category
      Select Case Unit.Type
        Case UnitType.Conversion
          ' For plain conversions both tests sit behind the non-empty StrFactor check, so a unit
          ' with an empty factor is never reported, even when its ConvertFrom names the unit.
          If Unit.StrFactor <> "" AndAlso (Unit.StrFactor.ToUpper().IndexOf("[" & uName.ToUpper() & "]") <> -1 OrElse Unit.ConvertFrom.ToUpper() = uName.ToUpper()) Then
            'the unit is used
            Return Unit.Name
          End If
        ' Formula units are checked in both directions, to and from, as well as by their
        ' ConvertFrom name.
        Case UnitType.ConversionFormula
          If Unit.FormulaTo.ToUpper().IndexOf("[" & uName.ToUpper() & "]") <> -1 OrElse Unit.FormulaFrom.ToUpper().IndexOf("[" & uName.ToUpper() & "]") <> -1 OrElse Unit.ConvertFrom.ToUpper() = uName.ToUpper() Then
            'the unit is used
            Return Unit.Name
          End If
        ' Constants, results and variables can refer to other units only through their Expression
        ' text.
        Case Else
          If Unit.Expression.ToUpper().IndexOf("[" & uName.ToUpper() & "]") <> -1 Then
            'the unit is used
            Return Unit.Name
          End If
      End Select
    Next

    Return Nothing
  End Function

  Friend Enum ResultFormat
    Normal
    Fixed
    Scientific
  End Enum
  ''' <summary>
  ''' Formats a result with NFI in the style chosen by Options.ResultFormat. Normal builds a custom
  ''' pattern of maxChars optional digits, then "0." and decimalPlaces optional digits. With
  ''' maxChars 11 and 4 places the pattern is "###########0.####", and 3.14159 becomes "3.1416".
  ''' </summary>
  Public Function FormattedResult(ByVal result As Double, ByVal decimalPlaces As Integer, ByVal maxChars As Integer) As String
    Dim s As String

    Select Case Options.ResultFormat
      Case ResultFormat.Normal
        s = result.ToString("".PadLeft(maxChars, "#"c) & "0.".PadRight(decimalPlaces + 2, "#"c), NFI)

      ' Scientific and Fixed always write exactly decimalPlaces digits after the point; for
      ' example "f4" writes 2 as "2.0000".
      Case ResultFormat.Scientific
        s = result.ToString("e" & decimalPlaces.ToString(), NFI)

      Case ResultFormat.Fixed
        s = result.ToString("f" & decimalPlaces.ToString(), NFI)

    End Select
    ' Any text longer than maxChars is redone in general format with maxChars minus 6 significant
    ' digits. With 11 characters "g5" is used, so 123456789012.5 becomes "1.2346E+11".
    If s.Length > maxChars Then
      s = result.ToString("g" & (maxChars - 6), NFI) ' "e000  =
    End If
    Return s
  End Function

  ''' <summary>
  ''' Returns False when the program should not go on: the user declined the prompt, or the
  ''' orientation change failed or is unavailable. Only a width of exactly 320 leads to the prompt;
  ''' any other width returns True without touching the display.
  ''' </summary>
  Public Function OrientationCheck(ByVal width As Integer) As Boolean
    If width = 320 Then
      If MsgBox("This version of CALConvert does not work in Landscape mode. Do you want to switch to Portrait mode? If you tap No CALConvert will close.", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, Nothing) = MsgBoxResult.No Then
        Return False
      End If

      'If MsgBoxResult.Yes
      Dim b As Boolean
      ' Only the display-orientation bit is set in dmFields, so the native call is told to apply
      ' that member alone. The constructor has already stored the buffer length in dmSize.
      Dim dm_port As Orientation.devicemodeW = New Orientation.devicemodeW()
      dm_port.dmFields = Orientation.DM_Fields.DM_DISPLAYORIENTATION
      dm_port.dmDisplayOrientation = Orientation.DMD.DMDO_0

      b = False
      Try
        ' No device name, window or flags are passed. A MissingMethodException, raised when the
        ' native entry point cannot be found, leaves b False and is reported like any other
        ' failure.
        Dim ret As Orientation.CDSRet = Orientation.ChangeDisplaySettingsEx(Nothing, dm_port.Data, IntPtr.Zero, 0, IntPtr.Zero)
        If ret = Orientation.CDSRet.DISP_CHANGE_SUCCESSFUL Then
          b = True
        End If
      Catch ex As MissingMethodException
      End Try

      'verify success
      If Not b Then MsgBox("Cannot change screen orientation. This version of CALConvert does not work in Landscape mode.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, Nothing) : Return False
    End If

    Return True

  End Function

  ''' <summary>
  ''' Groups the native display-settings call with the byte buffer and the enum values it takes.
  ''' </summary>
  Public Class Orientation
    'http://www.pinvoke.net/search.aspx?search=dmDisplayOrientation&namespace=[All]
    'works WM5
    'works WM6

    <StructLayout(LayoutKind.Explicit)> _
  Public Class devicemodeW
      ''' <summary>
      ''' The whole display-settings record as raw bytes. Every property below reads or writes a
      ''' fixed slice of it with BitConverter, in the platform's byte order, and Data returns this
      ''' same array rather than a copy.
      ''' </summary>
      <FieldOffset(0)> Private _data As Byte()

      ''' <summary>
      ''' Allocates 192 zeroed bytes and records that length in dmSize at offset 68, so the size
      ''' field matches the buffer handed to the native call.
      ''' </summary>
      Public Sub New()
        _data = New Byte(191) {}
        dmSize = Convert.ToInt16(_data.Length)
      End Sub

      Public ReadOnly Property Data() As Byte()
        Get
          Return _data
        End Get
      End Property

      ''' <summary>
      ''' Text fields take 64 bytes, which is 32 UTF-16 characters. The getter returns all 32
      ''' characters, trailing nulls included. The setter copies at most 64 bytes and leaves the
      ''' rest of the field as it was, so a shorter name does not clear the end of an older, longer
      ''' one.
      ''' </summary>
      Public Property dmDeviceName() As String
        Get
          Return System.Text.Encoding.Unicode.GetString(_data, 0, 64)
        End Get
        Set(ByVal value As String)
          Array.Copy(System.Text.Encoding.Unicode.GetBytes(value), 0, _data, 0, Math.Min(value.Length * 2, 64))
        End Set
      End Property

      Public Property dmSpecVersion() As Int16
        Get
          Return BitConverter.ToInt16(_data, 64)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 64, 2)
        End Set
      End Property

      Public Property dmDriverVersion() As Int16
        Get
          Return BitConverter.ToInt16(_data, 66)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 66, 2)
        End Set
      End Property

      Public Property dmSize() As Int16
        Get
          Return BitConverter.ToInt16(_data, 68)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 68, 2)
        End Set
      End Property

      Public Property dmDriverExtra() As Int16
        Get
          Return BitConverter.ToInt16(_data, 70)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 70, 2)
        End Set
      End Property

      ''' <summary>
      ''' Kept as a 32-bit value at offset 72; the enum is widened through CInt before its bytes are
      ''' written.
      ''' </summary>
      Public Property dmFields() As DM_Fields
        Get
          Return BitConverter.ToInt32(_data, 72)
        End Get
        Set(ByVal value As DM_Fields)
          Array.Copy(BitConverter.GetBytes(CInt(value)), 0, _data, 72, 4)
        End Set
      End Property

      Public Property dmOrientation() As Int16
        Get
          Return BitConverter.ToInt16(_data, 76)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 76, 2)
        End Set
      End Property

      Public Property dmPaperSize() As Int16
        Get
          Return BitConverter.ToInt16(_data, 78)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 78, 2)
        End Set
      End Property

      Public Property dmPaperLength() As Int16
        Get
          Return BitConverter.ToInt16(_data, 80)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 80, 2)
        End Set
      End Property

      Public Property dmPaperWidth() As Int16
        Get
          Return BitConverter.ToInt16(_data, 82)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 82, 2)
        End Set
      End Property

      Public Property dmScale() As Int16
        Get
          Return BitConverter.ToInt16(_data, 84)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 84, 2)
        End Set
      End Property

      Public Property dmCopies() As Int16
        Get
          Return BitConverter.ToInt16(_data, 86)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 86, 2)
        End Set
      End Property

      Public Property dmDefaultSource() As Int16
        Get
          Return BitConverter.ToInt16(_data, 88)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 88, 2)
        End Set
      End Property

      Public Property dmPrintQuality() As Int16
        Get
          Return BitConverter.ToInt16(_data, 90)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 90, 2)
        End Set
      End Property

      Public Property dmColor() As Int16
        Get
          Return BitConverter.ToInt16(_data, 92)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 92, 2)
        End Set
      End Property

      Public Property dmDuplex() As Int16
        Get
          Return BitConverter.ToInt16(_data, 94)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 94, 2)
        End Set
      End Property

      Public Property dmYResolution() As Int16
        Get
          Return BitConverter.ToInt16(_data, 96)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 96, 2)
        End Set
      End Property

      Public Property dmTTOption() As Int16
        Get
          Return BitConverter.ToInt16(_data, 98)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 98, 2)
        End Set
      End Property

      Public Property dmCollate() As Int16
        Get
          Return BitConverter.ToInt16(_data, 100)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 100, 2)
        End Set
      End Property

      ''' <summary>
      ''' Follows the same 64-byte rule as dmDeviceName, starting at offset 102.
      ''' </summary>
      Public Property dmFormName() As String
        Get
          Return System.Text.Encoding.Unicode.GetString(_data, 102, 64)
        End Get
        Set(ByVal value As String)
          Array.Copy(System.Text.Encoding.Unicode.GetBytes(value), 0, _data, 102, Math.Min(value.Length * 2, 64))
        End Set
      End Property

      Public Property dmLogPixels() As Int16
        Get
          Return BitConverter.ToInt16(_data, 166)
        End Get
        Set(ByVal value As Int16)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 166, 2)
        End Set
      End Property

      Public Property dmBitsPerPel() As Int32
        Get
          Return BitConverter.ToInt32(_data, 168)
        End Get
        Set(ByVal value As Int32)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 168, 4)
        End Set
      End Property

      Public Property dmPelsWidth() As Int32
        Get
          Return BitConverter.ToInt32(_data, 172)
        End Get
        Set(ByVal value As Int32)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 172, 4)
        End Set
      End Property

      Public Property dmPelsHeight() As Int32
        Get
          Return BitConverter.ToInt32(_data, 176)
        End Get
        Set(ByVal value As Int32)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 176, 4)
        End Set
      End Property

      Public Property dmDisplayFlags() As Int32
        Get
          Return BitConverter.ToInt32(_data, 180)
        End Get
        Set(ByVal value As Int32)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 180, 4)
        End Set
      End Property

      Public Property dmDisplayFrequency() As Int32
        Get
          Return BitConverter.ToInt32(_data, 184)
        End Get
        Set(ByVal value As Int32)
          Array.Copy(BitConverter.GetBytes(value), 0, _data, 184, 4)
        End Set
      End Property

      ''' <summary>
      ''' Stored as a 32-bit value at offset 188, but both accessors convert through Byte, matching
      ''' the Byte-based DMD enum.
      ''' </summary>
      Public Property dmDisplayOrientation() As DMD
        Get
          Return CType(BitConverter.ToInt32(_data, 188), Byte)
        End Get
        Set(ByVal value As DMD)
          Array.Copy(BitConverter.GetBytes(Convert.ToInt32(CType(value, Byte))), 0, _data, 188, 4)
        End Set
      End Property

    End Class


#Region "Definitions"

    Public Enum DM_Orient As Integer
      DMORIENT_PORTRAIT = 1
      DMORIENT_LANDSCAPE = 2
    End Enum

    ''' <summary>
    ''' Bit flags for dmFields that tell the native call which members of the record to apply.
    ''' </summary>
    Public Enum DM_Fields As Integer
      DM_DISPLAYORIENTATION = &H800000
      DM_DISPLAYQUERYORIENTATION = &H1000000
    End Enum

    Public Enum DMD As Byte
      DMDO_0 = 0
      DMDO_90 = 1
      DMDO_180 = 2
      DMDO_270 = 4
    End Enum

    Public Enum CDSFlags As Integer
      CDS_TEST = 2
      CDS_VIDEOPARAMETERS = 32
      CDS_RESET = &H40000000

    End Enum
    ''' <summary>
    ''' Result codes of ChangeDisplaySettingsEx; OrientationCheck treats every value other than
    ''' DISP_CHANGE_SUCCESSFUL as failure.
    ''' </summary>
    Public Enum CDSRet As Integer
      DISP_CHANGE_SUCCESSFUL = 0
      DISP_CHANGE_RESTART = 1
      DISP_CHANGE_FAILED = -1
      DISP_CHANGE_BADMODE = -2
      DISP_CHANGE_NOTUPDATED = -3
      DISP_CHANGE_BADFLAGS = -4
      DISP_CHANGE_BADPARAM = -5
    End Enum

#End Region

    ''' <summary>
    ''' lpDevMode receives the devicemodeW byte array directly, so the offsets used by its
    ''' properties must match the native record layout.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="ChangeDisplaySettingsEx")> _
    Public Shared Function ChangeDisplaySettingsEx(ByVal lpszDeviceName As String, ByVal lpDevMode As Byte(), ByVal hwnd As IntPtr, ByVal dwflags As CDSFlags, ByVal lParam As IntPtr) As CDSRet
    End Function

  End Class

  ''' <summary>
  ''' The shared read-only values are computed once, when the class is first used.
  ''' MY_DOCUMENTS_APP_FOLDER makes a native call at that moment.
  ''' </summary>
  Public Class [Const]
    Public Shared ReadOnly APP_NAME As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
    Public Shared ReadOnly LANG As String = System.Globalization.CultureInfo.CurrentCulture.ToString()
    ''' <summary>
    ''' CodeBase is a URI, so it is turned into a local file path through Uri.LocalPath before the
    ''' directory is taken.
    ''' </summary>
    Public Shared ReadOnly STARTUP_PATH As String = System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath)
    ''' <summary>
    ''' A fixed path under \Windows named after the assembly; an assembly named Calc, for example,
    ''' gives \Windows\Calc.htm.
    ''' </summary>
    Public Shared ReadOnly HELP_FILE As String = "\Windows\" & APP_NAME & ".htm"

    Public Shared ReadOnly BACK_COLOUR As System.Drawing.Color = System.Drawing.Color.FromArgb(225, 225, 210)

    Public Shared ReadOnly CALCONVERT_CATEGORY_EXTENSION As String = ".ccc"

    ''' <summary>
    ''' Joins the documents path with the assembly name, giving a per-program folder; any padding
    ''' left by GetSpecialFolder_MyDocuments goes into the path unchanged.
    ''' </summary>
    Public Shared ReadOnly MY_DOCUMENTS_APP_FOLDER As String = System.IO.Path.Combine(GetSpecialFolder_MyDocuments(), APP_NAME)
    Public Shared ReadOnly REG_FILE As String = System.IO.Path.Combine(STARTUP_PATH, APP_NAME & ".reg")


    Public Const LISTVIEW_VALUE_MAX_CHARS As Integer = 11 'HP has at least 10 chars for ListView
    Public Const DEFAULT_DP As Integer = 4
    Public Const UNIT_VALUE As Integer = 2
  End Class

End Module
