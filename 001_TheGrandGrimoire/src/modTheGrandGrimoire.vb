Imports Xamarin.Essentials
Imports Xamarin.Forms
Imports Plugin.Connectivity
Imports System.Threading.Tasks
Imports System.Linq
Imports System.IO
Imports Plugin.InAppBilling
Imports TheGrandGrimoire.GalleryPicker
Imports TheGrandGrimoire.AudioPlayEx
Imports TheGrandGrimoire.RegistryEditor
Imports TheGrandGrimoire.SMTPConnect
Imports TheGrandGrimoire.ErrorReportEx
Imports TheGrandGrimoire.FontMetricsEx
Imports System

''' <summary>
''' Only one constant feeds other code here: CUST_BACKGROUND_KEY supplies the value of
''' FavoritesBackground.eCustomBackground, so both always agree on 6.
''' </summary>
Public Module modTheGrandGrimoire
    Public Const ENCRYPT_KEY As String = "YOUR_ENCRYPTION_KEY"
    Public Const CUST_BACKGROUND_KEY As Integer = 6

    Public Enum FavoritesBackground
        eCustomBackground = CUST_BACKGROUND_KEY
    End Enum

    ''' <summary>
    ''' Members start at 1, so an unassigned SpellFormats field such as geSpellFormat holds 0, which
    ''' matches no member.
    ''' </summary>
    Public Enum SpellFormats
        eDnd35 = 1
        eWorldOfWarcraft = 2
        eDnd5 = 3
        ePathfinder = 4
        eRifts = 5
    End Enum
    Public Structure stSpellBooks
        Public sSpellBookName As String
        Public srcImageSource As ImageSource
        Public srcHighlightSource As ImageSource
        Public srcTransSource As ImageSource
        Public sDatabasePath As String
        Public eSpellFormat As SpellFormats
        ''' <summary>
        ''' Each argument is assigned to its matching field, so a new book is fully set up with no
        ''' later calls.
        ''' </summary>
        Public Sub New(sBookName As String, srcImage As ImageSource, srcHighlight As ImageSource, srcTransImage As ImageSource, sDatabase As String, eFormat As SpellFormats)
            sSpellBookName = sBookName
            srcImageSource = srcImage
            sDatabasePath = sDatabase
            eSpellFormat = eFormat
            srcHighlightSource = srcHighlight
            srcTransSource = srcTransImage
        End Sub
    End Structure
    ''' <summary>
    ''' Module-level state shared across the app; whichever code sets these fields is the only
    ''' source for later readers.
    ''' </summary>
    Public gstSelectedBook As stSpellBooks
    Public gadoSpellsList As clsADOLite.Connection
    Public gadoCustomList As clsADOLite.Connection
    Public gbHelpPageNavigate As Boolean
    Public gbFirstRun As Boolean
    Public gbPurchasePageNavigate As Boolean
    Public gbPreferencesPageNavigate As Boolean

    Public Structure PurchasedFormats
        Public bShowLogo As Boolean
        Public bDnd35 As Boolean
        Public bDnd5 As Boolean
        Public bPathfinder As Boolean
        Public bWow As Boolean
        Public bAll As Boolean
        Public bCustomSpells As Boolean
        Public bFounderOwner As Boolean
        Public bSpecialUser As Boolean
        Public bNoStoreAccount As Boolean
        Public sCustomBackFormat As String
        Public sCustomColor As String
    End Structure

    Public gstPurchasedFormats As PurchasedFormats

    Private gstrCustomBackground As Stream

    Public gdblResizeWidth As Double
    Public gdblResizeHeight As Double
    Public gdblWorkingHeight As Double
    Public gdblStatusBarHeight As Double

    ''' <summary>
    ''' VB bounds are inclusive, so this array has five slots, indexes 0 through 4.
    ''' </summary>
    Public gsBackgroundsIndex(4) As String
    Public giBackgroundKey As Integer

    Public giLevelIndex As Integer
    Public giClassIndex As Integer
    Public giSchoolIndex As Integer

    Public giScreenHeight As Integer
    Public giScreenWidth As Integer
    Public giAppRight As Integer
    Public giAppWidth As Integer

    Public geSpellFormat As SpellFormats

    Public gsCustomSearch As String = String.Empty
    Public gsDBPath As String = String.Empty
    Public gsVersion As String

    ''' <summary>
    ''' Reads and writes go through the platform registry service found by DependencyService; on
    ''' failure the error is reported and Get returns Nothing, so callers must allow for a missing
    ''' value.
    ''' </summary>
    Public Property RegistryValue(sKey As String) As Object
        Get
            Try
                Return DependencyService.Get(Of clsIRegistry).ReadValue(sKey)
            Catch ex As Exception
                CriticalError(ex)
            End Try
        End Get
        Set(objValue As Object)
            Try
                DependencyService.Get(Of clsIRegistry).WriteValue(sKey, objValue)
            Catch ex As Exception
                CriticalError(ex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Playback is handed to the platform audio service; failures are reported, not thrown.
    ''' </summary>
    Public Sub PlayMP3(sFile As String)
        Try
            DependencyService.Get(Of clsIAudio).PlayAudioFile(sFile)
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub
    Public Sub StopMP3()
        Try
            DependencyService.Get(Of clsIAudio).StopPlay()
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Color channels run from 0 to 1, so each is scaled to 0–255 and written in alpha-first order;
    ''' opaque red gives "#FFFF0000".
    ''' </summary>
    Public Function GetHexString(clrColor As Color) As String
        Dim iRed As Integer = CInt(clrColor.R * 255)
        Dim iGreen As Integer = CInt(clrColor.G * 255)
        Dim iBlue As Integer = CInt(clrColor.B * 255)
        Dim iAlpha As Integer = CInt(clrColor.A * 255)
        Dim sHex As String = String.Empty

        Try
            sHex = String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", iAlpha, iRed, iGreen, iBlue)
        Catch ex As Exception
            CriticalError(ex)
        End Try

        Return sHex
    End Function

    ''' <summary>
    ''' Horizontal sides scale by gdblResizeWidth and vertical sides by gdblResizeHeight, so both
    ''' factors must be set first; while they are still 0, every side becomes 0. Left 10 with a
    ''' width factor of 1.5 gives 15.
    ''' </summary>
    Public Function ReturnResizedMargin(thkCurrent As Thickness) As Thickness
        Dim thk As New Thickness
        Try
            thk.Left = thkCurrent.Left * gdblResizeWidth
            thk.Top = thkCurrent.Top * gdblResizeHeight
            thk.Right = thkCurrent.Right * gdblResizeWidth
            thk.Bottom = thkCurrent.Bottom * gdblResizeHeight
        Catch ex As Exception
            CriticalError(ex)
        End Try

        Return thk
    End Function

    ''' <summary>
    ''' If the connectivity check throws, the error is reported and the function returns its
    ''' default, False.
    ''' </summary>
    Public Function HasInternet() As Boolean
        Try
            HasInternet = CrossConnectivity.Current.IsConnected
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Function

    ''' <summary>
    ''' A Nothing exception is ignored; otherwise the HResult, message and source are joined on
    ''' separate lines and uploaded through the error-report service.
    ''' </summary>
    Public Sub CriticalError(exException As Exception)
        If exException IsNot Nothing Then
            Dim sExceptMessage As String = "Err#: " & exException.HResult & vbCrLf & exException.Message & vbCrLf & "Source: " & exException.Source

            DependencyService.Get(Of clsIErrorReport).UploadError(sExceptMessage)
        End If
    End Sub

    Public Sub SendMail(sTo As String, sFrom As String, sSubject As String, sMessage As String)
        Try
            DependencyService.Get(Of clsISmtp).SendMail(sTo, sFrom, sSubject, sMessage)
        Catch ex As Exception
            ' The mail service has reported the failure; the caller must not take it as sent.
            Throw
        End Try
    End Sub

    Public Function IsValidEmail(sEmailAddress As String) As String
        Dim i As Integer
        IsValidEmail = String.Empty

        Try
            If sEmailAddress.Length = 0 Then Exit Function
            i = sEmailAddress.IndexOf("@")

            If i = -1 Then
                IsValidEmail = "Invalid Email format - missing @ symbol."
                Exit Function
            End If

            If sEmailAddress.Split("@"c).Length > 2 Then
                IsValidEmail = "Invalid Email format - multiple @ symbols."
                Exit Function
            End If

            If sEmailAddress.StartsWith("@") Then
                IsValidEmail = "Invalid Email format - missing personal identifier."
                Exit Function
            End If

            If sEmailAddress.EndsWith("@") Then
                IsValidEmail = "Invalid Email format - missing internet provider."
                Exit Function
            End If

            i = sEmailAddress.IndexOf("@")

            ' The domain needs a dot, and not straight after the @.
            If sEmailAddress.IndexOf(".", i) < i + 2 Then
                IsValidEmail = "Invalid Email format - invalid internet provider name."
                Exit Function
            End If
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Function

    ''' <summary>
    ''' A run of "W" characters as long as the text stands in for the widest likely text; the font
    ''' size drops by one until the measured width falls below the whole-number part of the control
    ''' width.
    ''' </summary>
    Public Function GetFontSizeFit(iTextLength As Integer, dblFontSize As Double, dblControlWidth As Double) As Integer
        Dim iFontSize As Integer = CInt(dblFontSize)
        Dim sSample As String = New String("W"c, iTextLength)
        Dim dblLabelWidth As Double

        Try
            ' On every other platform the function returns the given size rounded to an Integer,
            ' with no measuring.
            If Device.RuntimePlatform = "Android" Then
                dblLabelWidth = DependencyService.Get(Of clsIFontMetrics).MeasureTextSize(sSample, dblControlWidth, iFontSize, "Arial").Width

                ' With a control width of 150.7 the limit is 150, so a sample exactly 150 wide
                ' still shrinks the font.
                Do While dblLabelWidth >= Int(dblControlWidth)
                    iFontSize = iFontSize - 1
                    dblLabelWidth = DependencyService.Get(Of clsIFontMetrics).MeasureTextSize(sSample, dblControlWidth, iFontSize, "Arial").Width
                Loop
            End If
        Catch ex As Exception
            CriticalError(ex)
        End Try

        Return iFontSize
    End Function

    ''' <summary>
    ''' Fills gstPurchasedFormats from the store, then saves it to the registry; the second Try runs
    ''' even if the first failed, so the registry always gets the current flag values.
    ''' </summary>
    Public Async Function LoadInAppPurchase() As Task
        Dim sPublicKey As String = String.Empty

        Try
            Select Case Device.RuntimePlatform
                Case "iOS"
                    ' On iOS only the yearly subscription is checked, and it alone sets bAll.
                    gstPurchasedFormats.bAll = Await GetInAppInfo("YOUR_APP_STORE_ID", "tgg_999_yearly", True)
                Case "Android"
                    sPublicKey = "YOUR_GOOGLE_PLAY_PUBLIC_KEY"
                    ' On Android the founder purchase grants everything; failing that, the other
                    ' full purchase and then the subscription are tried in turn, each only while
                    ' bAll is still False.
                    gstPurchasedFormats.bFounderOwner = Await GetInAppInfo(sPublicKey, "tgg_full_purchase4.99", False)
                    gstPurchasedFormats.bAll = gstPurchasedFormats.bFounderOwner
                    If Not gstPurchasedFormats.bAll Then gstPurchasedFormats.bAll = Await GetInAppInfo(sPublicKey, "tgg_full_purchase17.99", False)
                    If Not gstPurchasedFormats.bAll Then gstPurchasedFormats.bAll = Await GetInAppInfo(sPublicKey, "tgg_999_yearly", True)
                    ' The per-format and custom-spell products are checked separately, whatever
                    ' bAll turned out to be.
                    gstPurchasedFormats.bDnd5 = Await GetInAppInfo(sPublicKey, "tgg_dnd5e_purchase4.99", False)
                    gstPurchasedFormats.bDnd35 = Await GetInAppInfo(sPublicKey, "tgg_dnd35e_purchase4.99", False)
                    gstPurchasedFormats.bPathfinder = Await GetInAppInfo(sPublicKey, "tgg_pathfinder_purchase4.99", False)
                    gstPurchasedFormats.bWow = Await GetInAppInfo(sPublicKey, "tgg_wow_purchase4.99", False)
                    gstPurchasedFormats.bCustomSpells = Await GetInAppInfo(sPublicKey, "tgg_customspells_purchase2.99", False)
            End Select
        Catch ex As Exception
            ' These HResults mark the device as having no store account rather than a fault, so
            ' they are not reported.
            Select Case ex.HResult
                Case Is = -2146958592, -2145844848, -2145844748, -2143330041, -2147023579, -2147012865, -2147012867, -2147467261
                    gstPurchasedFormats.bNoStoreAccount = True
                Case Else
                    CriticalError(ex)
            End Select
        End Try

        Try
            ' Without a store account, the per-format, custom-spell, founder and special-user
            ' flags are cleared before saving.
            If gstPurchasedFormats.bNoStoreAccount Then
                gstPurchasedFormats.bCustomSpells = False
                gstPurchasedFormats.bDnd35 = False
                gstPurchasedFormats.bDnd5 = False
                gstPurchasedFormats.bFounderOwner = False
                gstPurchasedFormats.bPathfinder = False
                gstPurchasedFormats.bSpecialUser = False
                gstPurchasedFormats.bWow = False
            End If

            ' Only the four format flags and bAll are written, under these key names, for later
            ' reads through RegistryValue.
            RegistryValue("PurchasedDnD5e") = gstPurchasedFormats.bDnd5
            RegistryValue("PurchasedDnd35e") = gstPurchasedFormats.bDnd35
            RegistryValue("PurchasedPathfinder") = gstPurchasedFormats.bPathfinder
            RegistryValue("PurchasedWoW") = gstPurchasedFormats.bWow
            RegistryValue("Purchased") = gstPurchasedFormats.bAll
        Catch ex As Exception
            CriticalError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when a purchase of the requested type has exactly this product ID; an
    ''' unsupported billing platform returns False at once. Exceptions other than
    ''' InAppBillingPurchaseException pass up to the caller.
    ''' </summary>
    Private Async Function GetInAppInfo(sAppID As String, sProductID As String, bSubscription As Boolean) As Task(Of Boolean)
        Dim Connected As Boolean = False
        Dim Purchased As Boolean = False
        Dim purchases As IEnumerable(Of InAppBillingPurchase)
        Dim itemType As ItemType = ItemType.InAppPurchase

        If Not CrossInAppBilling.IsSupported Then Return Connected

        Try
            If bSubscription Then
                ' Subscriptions and one-time purchases are listed separately, so the type must
                ' match the product being checked.
                itemType = ItemType.Subscription
            End If

            ' connect
            Connected = Await CrossInAppBilling.Current.ConnectAsync(True)

            ' check purchases
            If Connected Then
                ' check in-app purchases
                purchases = Await CrossInAppBilling.Current.GetPurchasesAsync(itemType)
                If purchases.Any(Function(iapCurrent) iapCurrent.ProductId = sProductID) Then Purchased = True
            End If
        Catch purchaseEx As InAppBillingPurchaseException
            If Device.RuntimePlatform = "iOS" Then
                If purchaseEx.PurchaseError = PurchaseError.RestoreFailed Then

                End If
            Else
                Select Case purchaseEx.HResult
                    ' The same no-account HResults as in LoadInAppPurchase set the flag here too,
                    ' so the caller sees it even though this exception does not reach it.
                    Case Is = -2146958592, -2145844848, -2145844748, -2143330041, -2147023579, -2147012865, -2147012867, -2147467261
                        gstPurchasedFormats.bNoStoreAccount = True
                    Case Else
                        CriticalError(purchaseEx)
                End Select
            End If
        End Try

        ' Disconnect runs only after a successful connect; if connecting threw, Connected is still
        ' False and this step is skipped.
        If Connected Then
            ' disconnect
            Await CrossInAppBilling.Current.DisconnectAsync()
        End If

        Return Purchased
    End Function

    ''' <summary>
    ''' The work is synchronous; the Task only wraps the result. An extension such as "png" loads
    ''' "CustomBackground.png" into the private stream that GetFileMemStream returns.
    ''' </summary>
    Public Function LoadCustomBackground(sExtension As String) As Task(Of Boolean)
        Try
            gstrCustomBackground = DependencyService.Get(Of IPicturePicker).GetImageFromFile("CustomBackground." & sExtension)

            Return Task.FromResult(True)
        Catch ex As Exception
            Return Task.FromResult(False)
        End Try
    End Function

    ''' <summary>
    ''' Returns whatever stream LoadCustomBackground last stored, or Nothing if that has not yet
    ''' succeeded.
    ''' </summary>
    Public Function GetFileMemStream() As Stream
        Try
            Return gstrCustomBackground
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Module
