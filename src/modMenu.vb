''' <summary>
''' Wraps Win32 user32 menu calls so the program can build, inspect, change, show and trigger native
''' menus through integer handles. Items are addressed either by zero-based position or by command
''' ID. Most wrappers pass back the raw API result or turn it into a Boolean. Text reads allocate a
''' fixed 250-character buffer, and the modify and find routines build on those reads. Popup display
''' fills byte arrays sized like the POINT and RECT structures, so no structure types are declared,
''' and the cursor position is unpacked from such an array.
''' </summary>
Module modMenu

    '-- Direct Sub- menu access

    Private Declare Sub CopyMemory_FromBYTEtoINT32 Lib "kernel32" Alias "RtlMoveMemory" (ByRef lpvDest As Integer, ByRef lpvSource As Byte, ByVal cbCopy As Integer)

    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As Integer) As Integer
    Private Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function CreatePopupMenu Lib "user32" () As Integer
    Private Declare Function CreateMenu Lib "user32" () As Integer
    Private Declare Function DestroyMenu Lib "user32" (ByVal hMenu As Integer) As Integer
    Private Declare Function IsMenu Lib "user32" (ByVal hMenu As Integer) As Integer
    Private Declare Function GetMenu Lib "user32" (ByVal hWnd As Integer) As Integer
    Private Declare Function ModifyMenu_Str Lib "user32" Alias "ModifyMenuA" (ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByVal lpString As String) As Integer
    Private Declare Function ModifyMenu_Lng Lib "user32" Alias "ModifyMenuA" (ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByVal lpString As Integer) As Integer
    Private Declare Function AppendMenu_Str Lib "user32" Alias "AppendMenuA" (ByVal hMenu As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByVal lpNewItem As String) As Integer
    Private Declare Function InsertMenu Lib "user32" Alias "InsertMenuA" (ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByVal lpNewItem As String) As Integer
    Private Declare Function DeleteMenu Lib "user32" (ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer) As Integer
    Private Declare Function SetMenuItemBitmaps Lib "user32" (ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal hBitmapUnchecked As Integer, ByVal hBitmapChecked As Integer) As Integer
    Private Declare Function CheckMenuRadioItem Lib "user32" (ByVal hMenu As Integer, ByVal un1 As Integer, ByVal un2 As Integer, ByVal un3 As Integer, ByVal un4 As Integer) As Integer
    Private Declare Function CheckMenuItem Lib "user32" (ByVal hMenu As Integer, ByVal wIDCheckItem As Integer, ByVal wCheck As Integer) As Integer
    Private Declare Function HiliteMenuItem Lib "user32" (ByVal hwnd As Integer, ByVal hMenu As Integer, ByVal wIDHiliteItem As Integer, ByVal wHilite As Integer) As Integer
    Private Declare Function EnableMenuItem Lib "user32" (ByVal hMenu As Integer, ByVal wIDEnableItem As Integer, ByVal wEnable As Integer) As Integer
    Private Declare Function SetMenuDefaultItem Lib "user32" (ByVal hMenu As Integer, ByVal uItem As Integer, ByVal fByPos As Integer) As Integer
    Private Declare Function GetSubMenu Lib "user32" (ByVal hMenu As Integer, ByVal nPos As Integer) As Integer
    Private Declare Function GetMenuItemID Lib "user32" (ByVal hMenu As Integer, ByVal nPos As Integer) As Integer
    Private Declare Function GetMenuState Lib "user32" (ByVal hMenu As Integer, ByVal wID As Integer, ByVal wFlags As Integer) As Integer
    Private Declare Function GetMenuString Lib "user32" Alias "GetMenuStringA" (ByVal hMenu As Integer, ByVal wIDItem As Integer, ByVal lpString As String, ByVal nMaxCount As Integer, ByVal wFlag As Integer) As Integer
    Private Declare Function GetMenuItemCount Lib "user32" (ByVal hMenu As Integer) As Integer

    ''' <summary>
    ''' The structure arguments are declared ByRef Byte, so passing the first element of a byte
    ''' array hands the API the address of the whole array. The array must already be sized to the
    ''' structure, as UDT_InitPOINTAPI and UDT_InitRECT do.
    ''' </summary>
    Private Declare Function TrackPopupMenu_NoUDT Lib "user32" Alias "TrackPopupMenu" (ByVal hMenu As Integer, ByVal wFlags As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal nReserved As Integer, ByVal hWnd As Integer, ByRef lprc As Byte) As Integer
    Private Declare Function GetCursorPos_NoUDT Lib "user32" Alias "GetCursorPos" (ByRef lpPoint As Byte) As Integer

    ''' <summary>
    ''' These sizes match the Win32 POINT layout (two 32-bit integers) and RECT layout (four 32-bit
    ''' integers) that the byte arrays hold.
    ''' </summary>
    Private Const POINTAPI_UDTsize As Integer = 8
    Private Const RECT_UDTsize As Integer = 16

    ' TrackPopupMenu constants
    Private Const TPM_LEFTBUTTON As Integer = &H0
    Private Const TPM_RIGHTBUTTON As Integer = &H2
    Private Const TPM_LEFTALIGN As Integer = &H0
    Private Const TPM_CENTERALIGN As Integer = &H4
    Private Const TPM_RIGHTALIGN As Integer = &H8
    ''' <summary>
    ''' With this flag TrackPopupMenu returns the chosen command ID instead of posting WM_COMMAND to
    ''' the owner, and hPopUpMenu_Show relies on that.
    ''' </summary>
    Private Const TPM_RETURNCMD As Integer = &H100
    Private Const WM_COMMAND As Integer = &H111

    ' wFlags for Sub-Menus
    Private Const MF_INSERT As Integer = &H0
    ''' <summary>
    ''' Several values repeat (&amp;H80, &amp;H100, &amp;H200) because each flag only has meaning
    ''' for the call it is passed to.
    ''' </summary>
    Private Const MF_CHANGE As Integer = &H80
    Private Const MF_APPEND As Integer = &H100
    Private Const MF_DELETE As Integer = &H200
    Private Const MF_REMOVE As Integer = &H1000
    Private Const MF_BYCOMMAND As Integer = &H0
    Private Const MF_BYPOSITION As Integer = &H400
    Private Const MF_SEPARATOR As Integer = &H800
    Private Const MF_ENABLED As Integer = &H0
    Private Const MF_GRAYED As Integer = &H1
    Private Const MF_DISABLED As Integer = &H2
    Private Const MF_UNCHECKED As Integer = &H0
    Private Const MF_CHECKED As Integer = &H8
    Private Const MF_USECHECKBITMAPS As Integer = &H200
    Private Const MF_STRING As Integer = &H0
    Private Const MF_BITMAP As Integer = &H4
    Private Const MF_OWNERDRAW As Integer = &H100
    Private Const MF_POPUP As Integer = &H10
    Private Const MF_MENUBARBREAK As Integer = &H20
    Private Const MF_MENUBREAK As Integer = &H40
    Private Const MF_UNHILITE As Integer = &H0
    Private Const MF_HILITE As Integer = &H80
    Private Const MF_SYSMENU As Integer = &H2000
    Private Const MF_HELP As Integer = &H4000
    Private Const MF_MOUSESELECT As Integer = &H8000

   
    '-- Menu Handles, Returns & Checks
    Public Sub hMenu_ClickItem_ByPos(ByVal hWnd As Integer, ByVal hMenu As Integer, ByVal itemPos As Integer)
        Dim itemID As Integer, lRet As Integer
        ' GetMenuItemID yields -1 when the position holds a submenu or lies outside the menu, and
        ' that value is still posted as the command.
        itemID = GetMenuItemID(hMenu, itemPos)
        ' PostMessage queues the command and returns at once, so the window's handler runs later,
        ' just as if the user had picked the item. wParam carries the ID with a zero notification
        ' code.
        lRet = PostMessage(hWnd, WM_COMMAND, itemID, 0)
    End Sub

    Public Sub hMenu_ClickItem_ByID(ByVal hWnd As Integer, ByVal hMenu As Integer, ByVal itemID As Integer)
        Dim lRet As Integer
        lRet = PostMessage(hWnd, WM_COMMAND, itemID, 0)
    End Sub

    ''' <summary>
    ''' Returns a menu-bar handle when makePopupMenu is False and a popup handle otherwise. A zero
    ''' result means creation failed.
    ''' </summary>
    Public Function hMenu_Create(ByVal makePopupMenu As Boolean) As Integer
        Dim newMenu As Integer
        If (makePopupMenu = False) Then
            newMenu = CreateMenu()
        Else
            newMenu = CreatePopupMenu()
        End If
        hMenu_Create = newMenu
    End Function

    Public Function hMenu_DeleteItem_ByPos(ByVal hMenu As Integer, ByVal itemPos As Integer) As Integer
        Dim lRet As Integer
        ' Removes the item at a zero-based position, and any submenu attached to it is destroyed
        ' with it. The return is nonzero on success.
        lRet = DeleteMenu(hMenu, itemPos, MF_BYPOSITION)
        hMenu_DeleteItem_ByPos = lRet
    End Function

    Public Function hMenu_DeleteItem_ByID(ByVal hMenu As Integer, ByVal itemID As Integer) As Integer
        Dim lRet As Integer
        ' Same as the positional delete, but the item is found by command ID, and submenus are
        ' searched as well.
        lRet = DeleteMenu(hMenu, itemID, MF_BYCOMMAND)
        hMenu_DeleteItem_ByID = lRet
    End Function

    Public Function hMenu_Destroy(ByVal hMenu As Integer) As Boolean
        Dim lRet As Integer
        ' A zero handle is treated as already gone and reports success without calling the API.
        If (hMenu = 0) Then
            '-- Invalid menu handle
            hMenu_Destroy = True
            Exit Function
        Else
            '-- Good menu handle
            Do
                ' Deleting position 0 again and again shifts the remaining items up, so the loop
                ' empties the menu and stops when DeleteMenu fails on the empty menu. For example,
                ' three items take three successful deletes and one failing one.
                lRet = DeleteMenu(hMenu, 0, MF_BYPOSITION)
            Loop While lRet

            '-- Now destroy parent menu
            lRet = DestroyMenu(hMenu)
            ' True only if DestroyMenu released the now-empty handle.
            hMenu_Destroy = (lRet <> 0)
        End If
    End Function

	Public Function hMenu_Exists(hMenu As Integer) As Boolean
		Dim lRet As Integer
		' IsMenu gives nonzero only for a handle that currently names a menu, so a destroyed
		' handle reads as False.
		lRet = IsMenu(hMenu)
		hMenu_Exists = (lRet <> 0)
	End Function

	Public Function hMenu_GetMenuFromWindow(hWnd As Integer) As Integer
		Dim lRet As Integer
		' Returns the window's menu-bar handle, or 0 when the window has none.
		lRet = GetMenu(hWnd)
		hMenu_GetMenuFromWindow = lRet
	End Function

	Public Sub hMenu_InsertSubMenu(ByVal hMenu As Integer, ByVal hMenuPosition As Integer, ByVal hSubMenu As Integer, ByVal subMenuTitle As String)

		Dim lFlags As Integer

		' With MF_POPUP, the ID argument carries the submenu handle, so hSubMenu becomes the
		' item's dropdown. MF_BYPOSITION makes the new item land before the zero-based
		' hMenuPosition.
		lFlags = MF_BYPOSITION Or MF_POPUP Or MF_STRING
		InsertMenu(hMenu, hMenuPosition, lFlags, hSubMenu, subMenuTitle & vbNullChar)

	End Sub


	Private Sub UDT_InitRECT(ByRef udtBytes() As Byte)
		' ReDim gives a zero-filled array of exactly the structure size, replacing the one-element
		' array the caller declared.
		ReDim udtBytes(0 To RECT_UDTsize - 1)
	End Sub
	Private Sub UDT_InitPOINTAPI(ByRef udtBytes() As Byte)
		ReDim udtBytes(0 To POINTAPI_UDTsize - 1)
	End Sub

	Public Function hMenu_AddMenuItem(ByVal hMenu As Integer, ByVal mnuText As String, ByRef retMnuID As Integer, Optional ByVal startID As Integer = 0) As Boolean

		Dim mnuCount As Integer, lFlags As Integer, lRet As Integer

		' The current count is both the zero-based position the appended item will take and the
		' base of its new ID.
		mnuCount = GetMenuItemCount(hMenu)
		lFlags = MF_BYPOSITION
		' A text of exactly "-" makes a separator line instead of a text item.
		If (mnuText = "-") Then lFlags = lFlags Or MF_SEPARATOR

		' The ID is the next one-based slot plus the offset. For example, a menu with 3 items and
		' startID 100 gives ID 104.
		lRet = AppendMenu_Str(hMenu, lFlags, mnuCount + 1 + startID, mnuText & vbNullChar)
		If (lRet) Then
			' The ID is read back from the new item's position, so retMnuID reports what the menu
			' actually stored.
			retMnuID = GetMenuItemID(hMenu, mnuCount)
			hMenu_AddMenuItem = True
		Else
			' -1 marks failure for callers that only look at retMnuID.
			retMnuID = -1
			hMenu_AddMenuItem = False
		End If

	End Function

	Public Function hMenu_GetItemText_ByID(ByVal hMenu As Integer, ByVal mnuItemID As Integer) As String

		Dim lRet As Integer, sBuffer As String
		' GetMenuString writes at most 249 characters plus a terminator into this buffer, so
		' longer item text comes back cut short.
		sBuffer = New String(vbNullChar, 250)

		' The last argument 0 selects MF_BYCOMMAND. The return value is the number of characters
		' copied, which Left uses to drop the unused tail of the buffer; for example, "&Open"
		' returns 5.
		lRet = GetMenuString(hMenu, mnuItemID, sBuffer, Len(sBuffer), 0&)
		If (lRet > 0) Then
			hMenu_GetItemText_ByID = Left(sBuffer, lRet)
		Else
			hMenu_GetItemText_ByID = ""
		End If

	End Function

	Public Function hMenu_GetItemText_ByPos(ByVal hMenu As Integer, ByVal mnuItemPos As Integer) As String

		Dim lRet As Integer, sBuffer As String
		sBuffer = New String(vbNullChar, 250)

		' Same read as the ID version, but the item is addressed by zero-based position, which
		' also reaches submenu items that report no command ID.
		lRet = GetMenuString(hMenu, mnuItemPos, sBuffer, Len(sBuffer), MF_BYPOSITION)
		If (lRet > 0) Then
			hMenu_GetItemText_ByPos = Left(sBuffer, lRet)
		Else
			hMenu_GetItemText_ByPos = ""
		End If

	End Function

	Public Function hMenu_ModifyMenuItem_ByID(ByVal hMenu As Integer, ByVal mnuItemID As Integer, ByVal mnuDisabled As Boolean, ByVal mnuDisabledAndGrayed As Boolean, ByVal mnuChecked As Boolean, ByVal mnuCheckedWithBullet As Boolean, ByVal mnuDefaultBold As Boolean) As Boolean

		Dim sCmdText As String, lFlags As Integer, lRet As Integer

		' The text is read first because ModifyMenu rewrites the whole item, and passing it back
		' keeps the caption unchanged.
		sCmdText = hMenu_GetItemText_ByID(hMenu, mnuItemID)
		' The built flag set replaces the item's old state, so a False argument clears that state;
		' for example, mnuChecked False unchecks a checked item.
		lFlags = MF_BYCOMMAND
		If (mnuDisabledAndGrayed = True) Then lFlags = lFlags Or MF_GRAYED
		If (mnuDisabled = True) Then lFlags = lFlags Or MF_DISABLED
		If (mnuChecked = True) Then lFlags = lFlags Or MF_CHECKED

		lRet = ModifyMenu_Str(hMenu, mnuItemID, lFlags, mnuItemID, sCmdText)
		' Passing the same ID as first, last and chosen item turns the check mark into a radio
		' bullet for just this item.
		If (mnuCheckedWithBullet) Then lRet = CheckMenuRadioItem(hMenu, mnuItemID, mnuItemID, mnuItemID, MF_BYCOMMAND)
		If (mnuDefaultBold = True) Then lRet = SetMenuDefaultItem(hMenu, mnuItemID, MF_BYCOMMAND)

		' The result reflects only the last API call made, so with mnuDefaultBold set it reports
		' the outcome of SetMenuDefaultItem.
		hMenu_ModifyMenuItem_ByID = (lRet <> 0)

	End Function

	Public Function hMenu_SetItemText_ByID(ByVal hMenu As Integer, ByVal mnuItemID As Integer, ByVal mnuText As String) As Boolean

		Dim lRet As Integer
		' Only MF_BYCOMMAND is passed, so flags such as checked or grayed are reset along with the
		' new text.
		lRet = ModifyMenu_Str(hMenu, mnuItemID, MF_BYCOMMAND, mnuItemID, mnuText & vbNullChar)
		hMenu_SetItemText_ByID = (lRet <> 0)

	End Function

	Public Function hPopUpMenu_Show(ByVal ownerFormHWND As Integer, ByVal hMenu As Integer, ByRef selMnuItemID As Integer, ByRef selMnuItemText As String, Optional ByVal mnuOriginX As Integer = -1, Optional ByVal mnuOriginY As Integer = -1) As Boolean
		'-- caller can pass optional X,Y coord of mouse to force showing of menu
		'-- if X=-1, we get the position of X automatically, same for Y

		Dim flags As Integer, lRet As Integer

		' The owner window must be in the foreground for the popup to close when the user clicks
		' outside it.
		SetForegroundWindow(ownerFormHWND)

		' The cursor position is used only when both coordinates are -1. If just one is -1, that
		' -1 is used as a real screen coordinate.
		If (mnuOriginX = -1 And mnuOriginY = -1) Then
			Dim mnuOrigin(0) As Byte
			UDT_InitPOINTAPI(mnuOrigin)
			lRet = GetCursorPos_NoUDT(mnuOrigin(0))
			' Unpacks the eight bytes GetCursorPos wrote into screen X and Y.
			UDT_GetPOINTAPI_Info(mnuOrigin, mnuOriginX, mnuOriginY)
		End If

		'-- setup menu flags
		flags = TPM_LEFTALIGN Or TPM_RIGHTBUTTON Or TPM_RETURNCMD

		'-- rectangle structure to contain menu don't want to click, pass 1 to fool funct
		Dim mnuExclude(0) As Byte
		UDT_InitRECT(mnuExclude)

		'-- display the popup menu and wait for input
		lRet = TrackPopupMenu_NoUDT(hMenu, flags, mnuOriginX, mnuOriginY, 0, ownerFormHWND, mnuExclude(0))

		' TrackPopupMenu blocks until the menu closes. Because of TPM_RETURNCMD, lRet holds the
		' picked command ID, and 0 means the menu was dismissed or the call failed.
		If (lRet > 0) Then
			selMnuItemID = lRet
			' The text is looked up by ID in hMenu, and that lookup also finds items in its
			' submenus.
			selMnuItemText = hMenu_GetItemText_ByID(hMenu, lRet)
			hPopUpMenu_Show = True
		Else
			selMnuItemID = -1
			selMnuItemText = ""
			hPopUpMenu_Show = False
		End If
		' Message 0 is WM_NULL. Posting it to the owner gives its queue a message to process once
		' the menu closes.
		PostMessage(ownerFormHWND, &H0, 0, 0)

	End Function

	Public Function hMenu_IsItemEnabled_ByPos(ByVal hMenu As Integer, ByVal itemPos As Integer) As Boolean

		Dim lRet As Integer
		lRet = GetMenuState(hMenu, itemPos, MF_BYPOSITION)
		' Both the MF_DISABLED and MF_GRAYED bits are tested, since either one disables the item.
		' A missing item makes GetMenuState return -1, which has every bit set and so reads as
		' disabled.
		hMenu_IsItemEnabled_ByPos = ((lRet And (MF_DISABLED Or MF_GRAYED)) = 0)

	End Function

	Public Function hMenu_IsItemEnabled_ByID(ByVal hMenu As Integer, ByVal itemID As Integer) As Boolean
		Dim lRet As Integer
		lRet = GetMenuState(hMenu, itemID, MF_BYCOMMAND)
		' Same bit test as the positional version, with the item found by command ID.
		hMenu_IsItemEnabled_ByID = ((lRet And (MF_DISABLED Or MF_GRAYED)) = 0)
	End Function

	Public Function hMenu_GetSubMenuHWND_ByPos(ByVal hMenu As Integer, ByVal itemPos As Integer) As Integer
		Dim lRet As Integer
		' Returns 0 when the item at that position opens no submenu.
		lRet = GetSubMenu(hMenu, itemPos)
		hMenu_GetSubMenuHWND_ByPos = lRet
	End Function

	Public Function hMenu_FindItemPos_ByText(ByVal hMenu As Integer, ByVal itemText As String) As Integer
		Dim i As Integer, mnuCount As Integer, mnuItem As String, pos As Integer, foundPos As Integer

		'-- remove ampersands from menuTitle
		itemText = Replace(itemText, "&", "")
		' GetMenuItemCount gives -1 for an invalid handle, so the loop then never runs and -1 is
		' returned.
		mnuCount = GetMenuItemCount(hMenu)
		foundPos = -1
		For i = 0 To mnuCount - 1
			mnuItem = hMenu_GetItemText_ByPos(hMenu, i)
			' Text after a tab is the shortcut label, as in "&Open" & vbTab & "Ctrl+O", so only
			' the part before the tab is compared.
			pos = InStr(1, mnuItem, vbTab)
			If (pos > 0) Then mnuItem = Left(mnuItem, pos - 1)
			' Ampersands are stripped from both sides and the compare ignores case, so "open"
			' matches "&Open".
			mnuItem = Replace(mnuItem, "&", "")
			If (StrComp(mnuItem, itemText, vbTextCompare) = 0) Then
				' When captions repeat, the first matching position wins.
				foundPos = i
				Exit For
			End If
		Next
		hMenu_FindItemPos_ByText = foundPos

	End Function

	Public Function hMenu_GetItemCount(ByVal hMenu As Integer) As Integer
		Dim lRet As Integer
		lRet = GetMenuItemCount(hMenu)
		hMenu_GetItemCount = lRet
	End Function

	Public Function hMenu_GetItemID_ByPos(ByVal hMenu As Integer, ByVal itemPos As Integer) As Integer
		' GetMenuItemID gives -1 for a submenu item or an invalid position.
		hMenu_GetItemID_ByPos = GetMenuItemID(hMenu, itemPos)
	End Function


	Private Sub UDT_GetPOINTAPI_Info(ByRef udtBytes() As Byte, ByRef udtX As Integer, ByRef udtY As Integer)

		' Bytes 0–3 are the POINT's X and bytes 4–7 its Y, each copied as a 32-bit integer.
		CopyMemory_FromBYTEtoINT32(udtX, udtBytes(0), 4)
		CopyMemory_FromBYTEtoINT32(udtY, udtBytes(4), 4)

	End Sub

End Module
