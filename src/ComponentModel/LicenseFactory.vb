Option Compare Binary
Option Explicit On
Option Strict On

Imports System
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace RenroNor.ComponentModel

  ''' <summary>
  ''' Skips the code access security stack walk for each native Sleep call.
  ''' </summary>
  <System.Security.SuppressUnmanagedCodeSecurity()> _
  Friend NotInheritable Class LicenseFactory
    Implements IDisposable

#Region " Constant Declarations "

    Private Const BASE_DATE As Int32 = 36891                  '1/1/2001 als OLE-Datum
    ''' <summary>
    ''' Upper bound for day numbers and date codes; GetDateCode caps and wraps values against it.
    ''' </summary>
    Private Const HIGH_DATE As Int32 = 99999
    ''' <summary>
    ''' Keys are 17 digits. The checks look at a 5-digit first block and 4-digit partial windows.
    ''' </summary>
    Private Const PART_LENGTH As Int32 = 4
    Private Const PART1_LENGTH As Int32 = 5
    Private Const KEY_LENGTH As Int32 = 17
    ' Multiplikatoren für die Checksummenbildung
    Private Const POS_01_MULTIPLIER As Int32 = 17
    ''' <summary>
    ''' Each of the 17 digits gets its own weight in GetCheckSum; the weights are the numbers 1 to
    ''' 17, each used once.
    ''' </summary>
    Private Const POS_02_MULTIPLIER As Int32 = 12
    Private Const POS_03_MULTIPLIER As Int32 = 10
    Private Const POS_04_MULTIPLIER As Int32 = 8
    Private Const POS_05_MULTIPLIER As Int32 = 4
    Private Const POS_06_MULTIPLIER As Int32 = 15
    Private Const POS_07_MULTIPLIER As Int32 = 7
    Private Const POS_08_MULTIPLIER As Int32 = 5
    Private Const POS_09_MULTIPLIER As Int32 = 3
    Private Const POS_10_MULTIPLIER As Int32 = 13
    Private Const POS_11_MULTIPLIER As Int32 = 11
    Private Const POS_12_MULTIPLIER As Int32 = 6
    Private Const POS_13_MULTIPLIER As Int32 = 2
    Private Const POS_14_MULTIPLIER As Int32 = 16
    Private Const POS_15_MULTIPLIER As Int32 = 14
    Private Const POS_16_MULTIPLIER As Int32 = 9
    Private Const POS_17_MULTIPLIER As Int32 = 1

    Private Const STRING_CHECK As String = "1234567890"

    ''' <summary>
    ''' Partials made of one digit repeated four times, such as 7777, are rejected by
    ''' IsValidPartialKey.
    ''' </summary>
    Private Shared STRING_0 As String = New String("0"c, PART_LENGTH)
    Private Shared STRING_1 As String = New String("1"c, PART_LENGTH)
    Private Shared STRING_2 As String = New String("2"c, PART_LENGTH)
    Private Shared STRING_3 As String = New String("3"c, PART_LENGTH)
    Private Shared STRING_4 As String = New String("4"c, PART_LENGTH)
    Private Shared STRING_5 As String = New String("5"c, PART_LENGTH)
    Private Shared STRING_6 As String = New String("6"c, PART_LENGTH)
    Private Shared STRING_7 As String = New String("7"c, PART_LENGTH)
    Private Shared STRING_8 As String = New String("8"c, PART_LENGTH)
    Private Shared STRING_9 As String = New String("9"c, PART_LENGTH)

    ''' <summary>
    ''' First four characters of STRING_CHECK, "1234"; the next line reverses them to "4321". Both
    ''' are rejected as partials.
    ''' </summary>
    Private Shared STRING_WORK_1 As String = Left(STRING_CHECK, PART_LENGTH)
    Private Shared STRING_WORK_2 As String = Left(StrReverse(Left(STRING_CHECK, PART_LENGTH)), PART_LENGTH)

#End Region

#Region " API Function Declarations "

    ''' <summary>
    ''' Used by GetStatusInternal to delay every status check, with the delay growing after
    ''' failures.
    ''' </summary>
    Private Declare Auto Sub Sleep Lib "kernel32.dll" _
     Alias "Sleep" ( _
     ByVal dwMilliseconds As Int32 _
    )

#End Region

#Region " Object Constructors "

    Public Sub New()
      MyBase.New()
    End Sub

#End Region

#Region " Object Properties "

    ''' <summary>
    ''' The checksum of a key must divide evenly by this value. A value that IsPrime rejects is
    ''' replaced with 231.
    ''' </summary>
    Public Property Modulus() As Int32
      Get
        Return licensePrime
      End Get
      Set(ByVal Value As Int32)
        'Primzahl wird benötigt, da wir mit dem Nullrest arbeiten werden.
        If Me.IsPrime(Value) Then
          licensePrime = Value
        Else
          licensePrime = 231
        End If
      End Set
    End Property

    ''' <summary>
    ''' Trial division by odd divisors. The bound shrinks to prime \ i each round, so the loop ends
    ''' near the square root. Example 223: remainders by 3, 5, 7, 9, 11, 13 and 15 are nonzero, the
    ''' bound falls to 14 when i is 17, and it returns True. Even numbers return False at once.
    ''' </summary>
    Public Function IsPrime( ByVal prime As Int32 ) As Boolean
      Dim i As Int32
      Dim limit As Int32

      If prime Mod 2 = 0 Then
        Return False

      Else
        i = 3
        limit = prime
        While limit > i
          If prime Mod i = 0 Then
            Return False
          End If
          limit = prime \ i
          i += 2
        End While
      End If

      Return True
    End Function ' IsPrime

    ''' <summary>
    ''' After trimming, the key must be exactly 17 characters and all digits. Its three 4-digit
    ''' windows must not be trivial, and its weighted checksum must divide evenly by licensePrime.
    ''' </summary>
    Public Function IsValid(ByVal key As String) As Boolean
      Dim i As Int32
      Dim length As Int32

      key = Trim(key)

      'Prüfe die Keymm-Länge (Hier Long)
      If Len(key) <> KEY_LENGTH Then Return False
      ' Ist alles numerisch?
      If Not IsNumeric(key) Then Return False

      'Jede einzelne Position.
      length = Len(key)
      ' Checked digit by digit because IsNumeric accepts whole strings with signs or a decimal
      ' point. For example, "1234567890123.456" has 17 characters and is numeric, but fails here
      ' at the period.
      For i = 1 To length
        If Not IsNumeric(Mid(key, i, 1)) Then Return False
      Next i

      ' Zusätzlich werden ungewöhnliche Keys abgewiesen: Teilstücke wie 0000, 1111 ... 9999
      ' sowie 1234 und 4321 (4-stellig) sind unwirksam und dürfen nicht vergeben werden.

      'Partielle müssen isNumeric sein, da wir nur numerische Keys akzeptieren (s.o).
      Dim partial2 As String = Mid(key, PART1_LENGTH + 1, PART_LENGTH)
      ' The multiplier constants hold 10 and 14 and serve here as start positions. Together with
      ' position 6 above, the windows are characters 6-9, 10-13 and 14-17.
      Dim partial1 As String = Mid(key, POS_03_MULTIPLIER, PART_LENGTH)
      Dim partial3 As String = Mid(key, POS_15_MULTIPLIER, PART_LENGTH)

      If Not IsValidPartialKey(partial3) Then Return False
      If Not IsValidPartialKey(partial1) Then Return False
      If Not IsValidPartialKey(partial2) Then Return False

      Dim checkSum As Int32 = GetCheckSum(key)
      ' With the default licensePrime of 223, a key whose weighted sum is 446 passes, and one
      ' whose sum is 447 fails.
      If checkSum Mod licensePrime = 0 Then Return True
      Return False
    End Function ' IsValid

    ''' <summary>
    ''' Prepends length zeros and keeps the rightmost length characters. For example, (123, 5) gives
    ''' "0000000123", then "00123". Longer numbers lose leading digits: (123456, 5) gives "23456".
    ''' </summary>
    Private Function ZeroPad(ByVal number As Int32, ByVal length As Int32) As String
      Dim tmpNumber As String = Nothing
      If IsNumeric(number) AndAlso IsNumeric(length) Then
        tmpNumber = New String("0"c, length)
        tmpNumber &= number.ToString
        Return Right(tmpNumber, length)
      Else
        Return number.ToString
      End If
    End Function ' ZeroPad

#End Region

#Region " Object Functions "

    Public Property LicenseType() As LicenseType
      Get
        Return licType
      End Get
      Set(ByVal Value As LicenseType)
        ' Rejects values that are not named members of LicenseType, so licType only ever holds a
        ' defined value through this setter.
        If [Enum].IsDefined(GetType(LicenseType), Value) Then
          licType = Value
        Else
          Throw New InvalidEnumArgumentException("value", CInt(Value), GetType(LicenseType))
        End If
      End Set
    End Property

    Public Property EvaluationPeriod() As TimeSpan
      Get
        Return m_EvaluationPeriod
      End Get
      Set(ByVal Value As TimeSpan)
        m_EvaluationPeriod = Value
      End Set
    End Property

    ''' <summary>
    ''' Evaluation: the duration equals EvaluationPeriod and expireDate minus duration is not after
    ''' now. Private: the duration is exactly 9999 days. Anything else is Invalid. The result is
    ''' also stored in licType, which the LicenseType property then reports.
    ''' </summary>
    Private Function GetLicenseType(ByVal emitDate As DateTime, ByVal expireDate As DateTime, ByVal duration As TimeSpan) As LicenseType
      If duration = EvaluationPeriod AndAlso _
       expireDate.Subtract(duration) <= DateTime.Now Then
        licType = CType(LicenseType.Evaluation, LicenseType)
        Return licType
      End If
      If duration > EvaluationPeriod AndAlso _
      duration = TimeSpan.FromDays(9999) Then
        licType = CType(LicenseType.Private, LicenseType)
        Return licType
      End If
      licType = CType(LicenseType.Invalid, LicenseType)
      Return licType
    End Function

    ''' <summary>
    ''' Both inputs must be non-empty, and the key must have exactly six dash-separated segments.
    ''' Each decrypted segment becomes the passphrase for the next, so the decryption order below is
    ''' fixed. Segment 3 is decrypted with encryptKey. Its plaintext unlocks segments 2 and 4,
    ''' segment 2's plaintext unlocks segment 1, and segment 1's plaintext unlocks segment 0.
    ''' </summary>
    Public Function GetStatus(ByVal licenseKey As String, ByVal encryptKey As String) As LicenseStatus
      If licenseKey Is Nothing OrElse licenseKey = String.Empty OrElse _
       encryptKey Is Nothing OrElse encryptKey = String.Empty Then _
       Return LicenseStatus.Invalid
      Dim ret As LicenseStatus

      Dim seg As String() = licenseKey.Split(New Char() {"-"c})
      If seg.Length <> 6 Then Return LicenseStatus.Invalid

      Dim stringSoundexKey As String
      Dim stringApp0 As String
      Dim stringApp2 As String
      Dim stringApp1 As String
      Dim stringApp3 As String
      Dim stringApp4 As String

      m_Kernel.Passphrase = seg(3)
      ' Segment 5 is the only one decrypted with a still-encrypted segment, the raw text of
      ' segment 3, as its passphrase.
      stringSoundexKey = m_Kernel.Decrypt(seg(5))
      m_Kernel.Passphrase = encryptKey
      stringApp1 = m_Kernel.Decrypt(seg(3))
      m_Kernel.Passphrase = stringApp1
      stringApp2 = m_Kernel.Decrypt(seg(2))
      stringApp4 = m_Kernel.Decrypt(seg(4))
      m_Kernel.Passphrase = stringApp2
      stringApp3 = m_Kernel.Decrypt(seg(1))
      m_Kernel.Passphrase = stringApp3
      stringApp0 = m_Kernel.Decrypt(seg(0))

      ' Alles zusammenfügen, die Schlüsselzahl soll
      ' übereinstimmen.
      licenseKey = stringApp0 & "-" & stringApp3 & "-" & stringApp2 & "-" & stringApp1 & "-" & stringApp4 & "-" & stringSoundexKey

      ' Die Partials und die Daten in Originaloder-
      ' nung anordnen, sie sind derzeit verkehrt.
      m_Kernel.Passphrase = encryptKey
      ' The variables are reused: stringApp2 now holds the decrypted first segment and stringApp3
      ' the decrypted last one. These two date codes give the end and start dates.
      stringApp2 = licenseKey.Substring(0, licenseKey.IndexOf("-"))
      stringApp3 = licenseKey.Substring(licenseKey.LastIndexOf("-") + 1)

      ' Bedingung 1: Der Key muss einige Bedingungen erfüllen
      ' bevor wir ihn überhaupt entschlüsseln.
      licenseKey = licenseKey.Replace("-", "")        'Dashes doesnt count
      licenseKey = licenseKey.Replace(" ", "")        'Neither do spaces
      licenseKey = licenseKey.Replace(".", "")        'Or periods.
      licenseKey = licenseKey.Replace("+", "")

      ' Bedingung 2: Und er muss dekodiert sein. Der Key ist typischerweise lang.
      Dim encodedDateCode As Int32
      Dim decodeStart As Date
      Dim decodeEnd As Date
      Dim timeDelta As TimeSpan
      Dim keypart As String

      Try
        ' Both the caller's key and the decrypted segment 4 must pass LicenseSecret.Validate in
        ' their own modes before any date is derived.
        If Not LicenseSecret.Validate(encryptKey, LicenseSecretType.Password) Then
          Return LicenseStatus.Invalid
        End If
        If Not LicenseSecret.Validate(stringApp4, LicenseSecretType.Soundex) Then
          Return LicenseStatus.Invalid
        End If
        ' Integer.Parse throws on non-digit text. The Catch below turns that, and any decrypt or
        ' substring failure, into Invalid.
        encodedDateCode = Integer.Parse(stringApp4)
        ' Each date is its code minus the offset taken as an OLE day number. For example, offset
        ' 500 and code 40000 give OLE day 39500.
        decodeStart = GetDateCode(encodedDateCode, Integer.Parse(stringApp3))
        decodeEnd = GetDateCode(encodedDateCode, Integer.Parse(stringApp2))
        timeDelta = decodeEnd - decodeStart
        If GetLicenseType(decodeStart, decodeEnd, timeDelta) = LicenseType.Invalid Then _
         Return LicenseStatus.Invalid

        ' Pauschale... Wir müssen es jetzt noch etwas schärfer schleifen.
        ' From here, we'll also show the endDate as 5-digit numeric.
        keypart = ZeroPad(GetDateCode(encodedDateCode, decodeEnd), 5)

        ' ***
        ' Bedingung 3: Jetzt kann es interessant werden. Wir replazieren wieder den
        ' Datumsstring. Es muss die Prüfsumme stimmen. Zusätzlich wird auf bestimmte
        ' und unwandlungsfähige Zahlencodes geprüft, um auch Schummeleien zu entlarven.
        ' ***
        ret = GetStatusInternal(licenseKey.Substring(0, 17).Replace(stringApp2, ZeroPad(GetDateCode(encodedDateCode, decodeEnd), 5)), keypart, decodeEnd)
      Catch
        ret = LicenseStatus.Invalid
      End Try

      Return ret
    End Function ' GetStatus

    ''' <summary>
    ''' The key's first five characters must equal keypart, and then the key must pass IsValid. An
    ''' expiry at or before now gives Expired; a later one gives Valid.
    ''' </summary>
    Private Function GetStatusInternal(ByVal key As String, ByVal keypart As String, ByVal expireDate As DateTime) As LicenseStatus
      Dim ret As LicenseStatus = LicenseStatus.Invalid

      ' Ist der erste Teil des Keys gleich?
      ' Key-Teil1 entspricht dem Key oder wieder mal doppelt genäht.
      If Left(key, 5) = keypart Then
        ' Welcome müssen wir ihn noch auf einige Validitäts-
        ' anforderungen überprüfen. Wenn nun der Key ok ist...
        If IsValid(key) Then
          ' Aber abgelaufen ist!
          If expireDate <= DateTime.Now Then
            ret = LicenseStatus.Expired
          Else
            ret = LicenseStatus.Valid
          End If
        Else
          ret = LicenseStatus.Invalid
        End If
      End If

      ' Each consecutive Invalid result on this instance squares the delay: 2, 4, 16, 256, then
      ' 65536 ms, where it stays. A Valid or Expired result resets it to 2. The sleep happens
      ' before the result is returned.
      If ret = LicenseStatus.Invalid Then
        If sleepInterval < 32000 Then sleepInterval = sleepInterval * sleepInterval
      Else
        sleepInterval = 2
      End If
      Sleep(sleepInterval)

      Return ret
    End Function ' GetStatusInternal

    Public Function Create(ByVal keyValue As String, ByVal encryptKey As String, ByVal type As LicenseType, ByVal issueTime As DateTime) As String

      Return Nothing
    End Function

#Region "  Generate Methods "

    Private Function Generate(ByVal initialString As String) As String
      Return Nothing
    End Function

#End Region

#Region " SoundsLike "

    Private Function SoundsLike(ByVal word As String, ByVal accuracy As Int32) As String
      Return Nothing
    End Function

#End Region

#Region " Datecode convertor "

    ''' <summary>
    ''' Takes the whole OLE day number of the date, capped at HIGH_DATE, and adds the offset. Sums
    ''' above HIGH_DATE wrap by subtracting it; for example, 99990 + 20 = 100010 gives 11.
    ''' </summary>
    Private Function GetDateCode(ByVal soundex As Int32, ByVal chkDate As DateTime) As Int32
      Dim currentDay As Int32
      Dim singleData, returnZero As Int32

      currentDay = CInt(Fix(chkDate.ToOADate))    'We add the current days to the current amount of days from the system time.
      If currentDay > HIGH_DATE Then currentDay = HIGH_DATE
      singleData = soundex + currentDay
      If singleData > HIGH_DATE Then
        returnZero = singleData - HIGH_DATE
        Return returnZero
      Else
        Return singleData
      End If
    End Function

    ''' <summary>
    ''' Reverses the code back to a date: code minus offset, read as an OLE day number.
    ''' </summary>
    Private Function GetDateCode(ByVal soundex As Int32, ByVal code As Int32) As Date
      Dim dateApp As Date
      dateApp = Date.FromOADate(System.Convert.ToDouble(code - soundex))
      Return dateApp
    End Function

#End Region

#Region " CheckSum "

    ''' <summary>
    ''' Weighted digit sum. CInt throws on a non-digit character. The last three weights apply only
    ''' to 17-character keys, so a key of all ones scores 1 + 2 + ... + 17 = 153.
    ''' </summary>
    Private Function GetCheckSum(ByVal key As String) As Int32
      If key Is Nothing Then Throw New ArgumentNullException("key")
      Dim checkSum As Int32

      checkSum = 0
      checkSum += CInt(Mid(key, 1, 1)) * POS_01_MULTIPLIER
      checkSum += CInt(Mid(key, 2, 1)) * POS_02_MULTIPLIER
      checkSum += CInt(Mid(key, 3, 1)) * POS_03_MULTIPLIER
      checkSum += CInt(Mid(key, 4, 1)) * POS_04_MULTIPLIER
      checkSum += CInt(Mid(key, 5, 1)) * POS_05_MULTIPLIER
      checkSum += CInt(Mid(key, 6, 1)) * POS_06_MULTIPLIER
      checkSum += CInt(Mid(key, 7, 1)) * POS_07_MULTIPLIER
      checkSum += CInt(Mid(key, 8, 1)) * POS_08_MULTIPLIER
      checkSum += CInt(Mid(key, 9, 1)) * POS_09_MULTIPLIER
      checkSum += CInt(Mid(key, 10, 1)) * POS_10_MULTIPLIER
      checkSum += CInt(Mid(key, 11, 1)) * POS_11_MULTIPLIER
      checkSum += CInt(Mid(key, 12, 1)) * POS_12_MULTIPLIER
      checkSum += CInt(Mid(key, 13, 1)) * POS_13_MULTIPLIER
      checkSum += CInt(Mid(key, 14, 1)) * POS_14_MULTIPLIER

      If Len(key) = KEY_LENGTH Then
        checkSum += CInt(Mid(key, 15, 1)) * POS_15_MULTIPLIER
        checkSum += CInt(Mid(key, 16, 1)) * POS_16_MULTIPLIER
        checkSum += CInt(Mid(key, 17, 1)) * POS_17_MULTIPLIER
      End If

      Return checkSum
    End Function

#End Region


#Region " ValidPartial "

    ''' <summary>
    ''' Trims the partial, then rejects the ten repeated-digit strings, "1234" and "4321". False is
    ''' reached only when the text is neither four characters long nor numeric.
    ''' </summary>
    Private Function IsValidPartialKey(ByVal [partial] As String) As Boolean
      If [partial] Is Nothing Then Throw New ArgumentNullException("partial")

      'Mehr ist nicht gewünscht.
      [partial] = [partial].Trim
      If [partial].Length = PART_LENGTH OrElse _
       IsNumeric([partial]) Then
        If [partial] = STRING_0 Then Return False 'Not used
        If [partial] = STRING_1 Then Return False 'Not used
        If [partial] = STRING_2 Then Return False 'Not used
        If [partial] = STRING_3 Then Return False 'Not used
        If [partial] = STRING_4 Then Return False 'Not used
        If [partial] = STRING_5 Then Return False 'Not used
        If [partial] = STRING_6 Then Return False 'Not used
        If [partial] = STRING_7 Then Return False 'Not used
        If [partial] = STRING_8 Then Return False 'Not used
        If [partial] = STRING_9 Then Return False 'Not used
        If [partial] = STRING_WORK_1 Then Return False
        If [partial] = STRING_WORK_2 Then Return False
        Return True
      End If
      Return False
    End Function

#End Region

#End Region

#Region " Object Finalizer "

    ''' <summary>
    ''' The finalizer and Dispose share one cleanup path through Dispose(Boolean).
    ''' </summary>
    Protected Overrides Sub Finalize()
      MyClass.Dispose(False)
    End Sub ' Finalize

#End Region

#Region " Object Destructor "

    Public Sub Dispose() Implements IDisposable.Dispose
      MyClass.Dispose(True)
      System.GC.SuppressFinalize(Me)
    End Sub ' Dispose

    ''' <summary>
    ''' The disposed flag makes repeated calls do nothing. Afterwards m_Kernel is Nothing, so
    ''' GetStatus must not be called on a disposed instance.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
      ' Check to see if Dispose has already been called.
      If Not (Me.disposed) Then
        ' Dispose other objects
        If m_Kernel IsNot Nothing Then _
        m_Kernel.Dispose()
        m_Kernel = Nothing
      End If
      disposed = True
    End Sub ' Dispose

#End Region

#Region " Object Fields "

    ''' <summary>
    ''' GetStatus reassigns this object's Passphrase several times per call. The steps of one call
    ''' rely on no other call changing it between them.
    ''' </summary>
    Private m_Kernel As LicenseKernel = New LicenseKernel
    ''' <summary>
    ''' Current delay in milliseconds for GetStatusInternal; it starts at 2.
    ''' </summary>
    Private sleepInterval As Int32 = 2
    Private keyFormat As Int32 = Integer.Parse("1" & New String("0"c, PART1_LENGTH))
    Private disposed As Boolean = False
    ''' <summary>
    ''' Default modulus; 223 passes IsPrime, as traced above.
    ''' </summary>
    Private licensePrime As Int32 = 223
    Private licType As LicenseType
    ''' <summary>
    ''' Fifteen days, matching the period stated in LicenseDialog.ShowEvaluation. GetLicenseType
    ''' compares durations against this value exactly.
    ''' </summary>
    Private m_EvaluationPeriod As TimeSpan = TimeSpan.FromDays(15)

#End Region

  End Class ' LicenseFactory 

End Namespace ' RenroNor.ComponentModel
