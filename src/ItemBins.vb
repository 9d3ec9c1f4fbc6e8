' Keeps bin entries, each with a quantity and its own list of serial/lot entries, and can merge
' duplicates at both levels. ItemBins and ItemSerialLots are ordered lists whose add methods
' append the new item and return it. Their Consolidate methods fold entries with the same trimmed,
' upper-cased number into the first such entry and sum the quantities. ItemBins.Consolidate also
' moves lots from merged bins and then consolidates each remaining bin's lots. ItemBin and
' ItemSerialLot round quantities to g_iDecimalPlacesForQtyTrx places on construction, read and
' write, and SerialLotItemBase supplies the lot attributes that consolidation copies.
Partial Public Class DataStructures
    <ComClass(ItemBins.ClassId, ItemBins.InterfaceId, ItemBins.EventsId)> _
    Public Class ItemBins
        Implements System.Collections.IEnumerable, System.IDisposable

        ''' <summary>
        ''' COM identities for ItemBins; ItemBin and ItemSerialLots carry their own sets.
        ''' </summary>
        Public Const ClassId As String = "6cf8e0aa-9a3d-4a59-89b4-1499a200e97f"
        Public Const InterfaceId As String = "d7db98bd-578b-4bce-a2ae-40a37226c23c"
        Public Const EventsId As String = "97a681c0-0fa9-4ab9-b5f8-0066b32b3fee"

        ''' <summary>
        ''' Bins are kept in insertion order. Consolidate rewrites this list in place, so later
        ''' duplicate bins a caller still holds are no longer in it afterwards.
        ''' </summary>
        Private m_Bins As New ArrayList
        Private disposedValue As Boolean = False ' To detect redundant calls

        ''' <summary>
        ''' Merges bins whose numbers match after Trim and ToUpper into the first such bin and keeps
        ''' the order of first appearance. For example, "A1" 3 holding lot L1 2, followed by "a1 " 2
        ''' holding lot L1 2, becomes one bin "A1" 5 whose lot list is L1 4. The surviving object is
        ''' the original first bin, changed in place. A Nothing BinNumber throws. The method is
        ''' declared without a return type and returns Nothing.
        ''' </summary>
        Public Function Consolidate()
            Dim itmTmp As DataStructures.ItemBin
            ' A VB Collection is used for its string keys and because it enumerates items in the
            ' order they were added.
            Dim itmTempCol As New Collection

            For Each itmBin As DataStructures.ItemBin In m_Bins
                ' The key is the normalised bin number, so "A1", " a1" and "A1  " all share one
                ' entry.
                If itmTempCol.Contains(itmBin.BinNumber.Trim.ToUpper) = False Then
                    itmTempCol.Add(itmBin, itmBin.BinNumber.Trim.ToUpper)
                Else
                    ' itmTmp is the first bin seen with this key. The current bin's quantity and
                    ' lots are folded into it, and the current bin is left out of the rebuilt
                    ' list.
                    itmTmp = itmTempCol(itmBin.BinNumber.Trim.ToUpper)
                    With itmTmp
                        ' The two quantities are already rounded, and the setter rounds their sum
                        ' again; with two places, 1.25 + 2.5 stores 3.75.
                        .Quantity += itmBin.Quantity
                        'Add new serial lot to previous bin SLs
                        If Not itmBin.SerialLotNumbers Is itmTmp.SerialLotNumbers Then
                        ' This loop runs only when the two bins hold different lot lists. Adding
                        ' to a list while enumerating that same list would never end, because the
                        ' enumerator checks Count again after every Add.
                        For Each Lot As DataStructures.ItemSerialLot In itmBin.SerialLotNumbers
                            ' Add builds a new lot with the same number and quantity through
                            ' ItemSerialLot's constructor, so the number is stored unpadded. The
                            ' With block then copies the listed attributes onto that new lot; the
                            ' source lot object is not moved.
                            With itmTmp.SerialLotNumbers.Add(Lot.SerialLotNumber, Lot.Quantity)
                                .HoldFlag = Lot.HoldFlag
                                .MfgBatchNo = Lot.MfgBatchNo
                                .MfgSerialLotNumber = Lot.MfgSerialLotNumber
                                .HoldReason = Lot.HoldReason
                                .Comment1 = Lot.Comment1
                                .Comment2 = Lot.Comment2
                                .EffectiveDate = Lot.EffectiveDate
                                .ExpirationDate = Lot.ExpirationDate
                                .Release = Lot.Release
                                .User_14_date = Lot.User_14_date
                                .User_15_date = Lot.User_15_date
                                .User_16_date = Lot.User_16_date
                                .User_def_fld_1 = Lot.User_def_fld_1
                                .User_def_fld_2 = Lot.User_def_fld_2
                                .User_def_fld_3 = Lot.User_def_fld_3
                                .User_def_fld_4 = Lot.User_def_fld_4
                                .User_def_fld_5 = Lot.User_def_fld_5
                                .User_fld_10 = Lot.User_fld_10
                                .User_fld_11 = Lot.User_fld_11
                                .User_fld_12 = Lot.User_fld_12
                                .User_fld_13 = Lot.User_fld_13
                                .User_fld_17 = Lot.User_fld_17
                                .User_fld_18 = Lot.User_fld_18
                                .User_fld_19 = Lot.User_fld_19
                                .User_fld_20 = Lot.User_fld_20
                                .User_fld_6 = Lot.User_fld_6
                                .User_fld_7 = Lot.User_fld_7
                                .User_fld_8 = Lot.User_fld_8
                                .User_fld_9 = Lot.User_fld_9
                            End With
                        Next
                        End If
                    End With
                End If
            Next

            ' The list is rebuilt only after the loop, because the loop above is enumerating
            ' m_Bins, and clearing it there would end the loop early.
            m_Bins.Clear()
            ' The Collection yields bins in first-appearance order. Each survivor's lots are
            ' merged by number before the bin is added back.
            For Each itmTmp In itmTempCol
                itmTmp.SerialLotNumbers.Consolidate()
                m_Bins.Add(itmTmp)
            Next
            ' Empties the temporary keyed copy; the bins themselves live on in m_Bins.
            itmTempCol.Clear()
        End Function

        ''' <summary>
        ''' Counts bin entries, so before Consolidate each duplicate bin number counts separately.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return m_Bins.Count
            End Get
        End Property

        ''' <summary>
        ''' Appends a new ItemBin without checking for an existing bin number; duplicates stay
        ''' separate until Consolidate runs.
        ''' </summary>
        Public Function add(ByVal sBinNumber As String, _
                            ByVal dQuantity As Double) As ItemBin
            Dim oNewBinItem As New ItemBin(sBinNumber, dQuantity)

            m_Bins.Add(oNewBinItem)
            Return oNewBinItem
        End Function

        ''' <summary>
        ''' Zero-based position in insertion order, or in first-appearance order after Consolidate.
        ''' </summary>
        Public ReadOnly Property Item(ByVal IndexKey As Object) As ItemBin
            Get
                Return DirectCast(m_Bins.Item(IndexKey), ItemBin)
            End Get
        End Property

        ''' <summary>
        ''' Enumerates the live list by position.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New BinEnumerator(m_Bins)
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Only records the call; the bins and their lot lists are not disposed.
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Uses the same position-based walk as the other enumerators here: it shares m_Bins,
        ''' starts at -1, and Current throws outside 0 to Count-1.
        ''' </summary>
        Private Class BinEnumerator
            Implements IEnumerator

            Private m_Bins As ArrayList
            Private m_Position As Integer = -1

            Public Sub New(ByVal Bins As ArrayList)
                m_Bins = Bins
            End Sub

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return m_Bins(m_Position)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                m_Position += 1
                If m_Position < m_Bins.Count Then
                    Return True
                Else
                    Return False
                End If
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                m_Position = -1
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' One bin entry: a bin number, an optional from-bin number, a rounded quantity, user fields,
    ''' two comments and its own ItemSerialLots list, which starts empty for each new bin.
    ''' </summary>
    <ComClass(ItemBin.ClassId, ItemBin.InterfaceId, ItemBin.EventsId)> _
    Public Class ItemBin

        Public Const ClassId As String = "b340d339-b039-480c-999c-f7f3ce2e043c"
        Public Const InterfaceId As String = "202fd6b2-1100-4eef-843b-59b916aa7974"
        Public Const EventsId As String = "7e4c1aec-2e60-4407-9920-ed17ba724d89"

        ''' <summary>
        ''' BinNumber and FromBinNumber start as Nothing. Consolidate calls Trim on BinNumber, so
        ''' every bin needs a number before that call.
        ''' </summary>
        Private c_sBinNumber As String
        Private c_sFromBinNumber As String
        Private c_dQty As Double
        Private c_sUser_def_fld_1 As String = ""
        Private c_sUser_def_fld_2 As String = ""
        Private c_sUser_def_fld_3 As String = ""
        Private c_sUser_def_fld_4 As String = ""
        Private c_sUser_def_fld_5 As String = ""
        Private c_sUser_fld_6 As String = ""
        Private c_sUser_fld_7 As String = ""
        ''' <summary>
        ''' The numeric user fields are stored as given, without the rounding Quantity applies.
        ''' </summary>
        Private c_dUser_fld_8 As Double = 0
        Private c_dUser_fld_9 As Double = 0
        Private c_dUser_fld_10 As Double = 0
        Private c_dUser_fld_11 As Double = 0
        Private c_dUser_fld_12 As Double = 0
        Private c_dUser_fld_13 As Double = 0
        ''' <summary>
        ''' The three date user fields start at #1/1/1753#, as in SerialLotItemBase.
        ''' </summary>
        Private c_dtUser_14_date As DateTime = #1/1/1753#
        Private c_dtUser_15_date As DateTime = #1/1/1753#
        Private c_dtUser_16_date As DateTime = #1/1/1753#
        Private c_iUser_fld_17 As Int16 = 0
        Private c_iUser_fld_18 As Int16 = 0
        Private c_iUser_fld_19 As Int16 = 0
        Private c_iUser_fld_20 As Int16 = 0
        Private c_sComment_1 As String = ""
        Private c_sComment_2 As String = ""
        ''' <summary>
        ''' Each bin gets its own lot list. The setter can make two bins share one list; Consolidate
        ''' detects this and then copies no lots.
        ''' </summary>
        Private c_oSerialLotNumbersRecievedWithBins As New ItemSerialLots

        Public Property SerialLotNumbers() As ItemSerialLots
            Get
                Return c_oSerialLotNumbersRecievedWithBins
            End Get
            Set(ByVal Value As ItemSerialLots)
                c_oSerialLotNumbersRecievedWithBins = Value
            End Set
        End Property

        ''' <summary>
        ''' The quantity is rounded here, so the stored value is already rounded; with two places,
        ''' 0.125 becomes 0.12 because Math.Round rounds halves to even.
        ''' </summary>
        Public Sub New(ByVal BinNumber As String, ByVal Quantity As Double)
            c_sBinNumber = BinNumber
            c_dQty = System.Math.Round(Quantity, g_iDecimalPlacesForQtyTrx)
        End Sub

        ''' <summary>
        ''' The setter stores the value unchanged. Trimming and upper-casing happen only inside
        ''' Consolidate's key, so the surviving bin keeps its original spelling.
        ''' </summary>
        Public Property BinNumber() As String
            Get
                Return c_sBinNumber
            End Get
            Set(ByVal Value As String)
                c_sBinNumber = Value
            End Set
        End Property

        ''' <summary>
        ''' FromBinNumber is carried as given, and Consolidate ignores it, so bins with the same
        ''' number but different from-bins are merged.
        ''' </summary>
        Public Property FromBinNumber() As String
            Get
                Return c_sFromBinNumber
            End Get
            Set(ByVal Value As String)
                c_sFromBinNumber = Value
            End Set
        End Property

        ''' <summary>
        ''' Rounded on both read and write to g_iDecimalPlacesForQtyTrx places, so a read returns
        ''' the precision the setter stored.
        ''' </summary>
        Public Property Quantity() As Double
            Get
                Return System.Math.Round(c_dQty, g_iDecimalPlacesForQtyTrx)
            End Get
            Set(ByVal Value As Double)
                c_dQty = System.Math.Round(Value, g_iDecimalPlacesForQtyTrx)
            End Set
        End Property

        Public Property User_def_fld_1() As String
            Get
                Return c_sUser_def_fld_1
            End Get
            Set(ByVal Value As String)
                c_sUser_def_fld_1 = Value
            End Set
        End Property

        Public Property User_def_fld_2() As String
            Get
                Return c_sUser_def_fld_2
            End Get
            Set(ByVal Value As String)
                c_sUser_def_fld_2 = Value
            End Set
        End Property

        Public Property User_def_fld_3() As String
            Get
                Return c_sUser_def_fld_3
            End Get
            Set(ByVal Value As String)
                c_sUser_def_fld_3 = Value
            End Set
        End Property

        Public Property User_def_fld_4() As String
            Get
                Return c_sUser_def_fld_4
            End Get
            Set(ByVal Value As String)
                c_sUser_def_fld_4 = Value
            End Set
        End Property

        Public Property User_def_fld_5() As String
            Get
                Return c_sUser_def_fld_5
            End Get
            Set(ByVal Value As String)
                c_sUser_def_fld_5 = Value
            End Set
        End Property

        Public Property User_fld_6() As String
            Get
                Return c_sUser_fld_6
            End Get
            Set(ByVal Value As String)
                c_sUser_fld_6 = Value
            End Set
        End Property

        Public Property User_fld_7() As String
            Get
                Return c_sUser_fld_7
            End Get
            Set(ByVal Value As String)
                c_sUser_fld_7 = Value
            End Set
        End Property

        Public Property User_fld_8() As Double
            Get
                Return c_dUser_fld_8
            End Get
            Set(ByVal Value As Double)
                c_dUser_fld_8 = Value
            End Set
        End Property

        Public Property User_fld_9() As Double
            Get
                Return c_dUser_fld_9
            End Get
            Set(ByVal Value As Double)
                c_dUser_fld_9 = Value
            End Set
        End Property

        Public Property User_fld_10() As Double
            Get
                Return c_dUser_fld_10
            End Get
            Set(ByVal Value As Double)
                c_dUser_fld_10 = Value
            End Set
        End Property

        Public Property User_fld_11() As Double
            Get
                Return c_dUser_fld_11
            End Get
            Set(ByVal Value As Double)
                c_dUser_fld_11 = Value
            End Set
        End Property

        Public Property User_fld_12() As Double
            Get
                Return c_dUser_fld_12
            End Get
            Set(ByVal Value As Double)
                c_dUser_fld_12 = Value
            End Set
        End Property

        Public Property User_fld_13() As Double
            Get
                Return c_dUser_fld_13
            End Get
            Set(ByVal Value As Double)
                c_dUser_fld_13 = Value
            End Set
        End Property

        Public Property User_14_date() As DateTime
            Get
                Return c_dtUser_14_date
            End Get
            Set(ByVal Value As DateTime)
                c_dtUser_14_date = Value
            End Set
        End Property

        Public Property User_15_date() As DateTime
            Get
                Return c_dtUser_15_date
            End Get
            Set(ByVal Value As DateTime)
                c_dtUser_15_date = Value
            End Set
        End Property

        Public Property User_16_date() As DateTime
            Get
                Return c_dtUser_16_date
            End Get
            Set(ByVal Value As DateTime)
                c_dtUser_16_date = Value
            End Set
        End Property

        ''' <summary>
        ''' Int16 fields, so values outside -32768 to 32767 cannot be assigned.
        ''' </summary>
        Public Property User_fld_17() As Int16
            Get
                Return c_iUser_fld_17
            End Get
            Set(ByVal Value As Int16)
                c_iUser_fld_17 = Value
            End Set
        End Property

        Public Property User_fld_18() As Int16
            Get
                Return c_iUser_fld_18
            End Get
            Set(ByVal Value As Int16)
                c_iUser_fld_18 = Value
            End Set
        End Property

        Public Property User_fld_19() As Int16
            Get
                Return c_iUser_fld_19
            End Get
            Set(ByVal Value As Int16)
                c_iUser_fld_19 = Value
            End Set
        End Property

        Public Property User_fld_20() As Int16
            Get
                Return c_iUser_fld_20
            End Get
            Set(ByVal Value As Int16)
                c_iUser_fld_20 = Value
            End Set
        End Property

        ''' <summary>
        ''' These are Comment_1 and Comment_2 on a bin but Comment1 and Comment2 on a lot; they are
        ''' separate properties, and Consolidate does not merge bin comments.
        ''' </summary>
        Public Property Comment_1() As String
            Get
                Return c_sComment_1
            End Get
            Set(ByVal Value As String)
                c_sComment_1 = Value
            End Set
        End Property

        Public Property Comment_2() As String
            Get
                Return c_sComment_2
            End Get
            Set(ByVal Value As String)
                c_sComment_2 = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Ordered list of ItemSerialLot objects. Add appends a lot with the given number and a rounded
    ''' quantity and returns it so the caller can set its attributes. Consolidate merges lots by
    ''' number.
    ''' </summary>
    <ComClass(ItemSerialLots.ClassId, ItemSerialLots.InterfaceId, ItemSerialLots.EventsId)> _
    Public Class ItemSerialLots
        Implements System.Collections.IEnumerable, System.IDisposable

        Public Const ClassId As String = "5ea8c707-b563-4e8b-91f5-ec3a8dc8173e"
        Public Const InterfaceId As String = "85b50208-1245-485f-8921-148b8e6820a5"
        Public Const EventsId As String = "710024bd-f334-4faf-a18c-dee13fd0b8e8"

        ''' <summary>
        ''' Lots are kept in insertion order; Consolidate rebuilds the list with one lot per
        ''' normalised number.
        ''' </summary>
        Private m_SerialLotsItems As New ArrayList
        Private disposedValue As Boolean = False ' To detect redundant calls

        ''' <summary>
        ''' Folds lots whose numbers match after Trim and ToUpper into the first such lot and sums
        ''' the quantities; the other attributes of later duplicates are dropped. For example, "L1"
        ''' 2, "    l1" 1.5 and "L2" 1 become "L1" 3.5 and "L2" 1, so a number padded by the
        ''' SerialLotNumber setter merges with its unpadded form. A Nothing number throws, and the
        ''' result is Nothing.
        ''' </summary>
        Public Function Consolidate()
            Dim itmTmp As DataStructures.ItemSerialLot
            Dim itmTempCol As New Collection

            For Each itmLot As DataStructures.ItemSerialLot In m_SerialLotsItems
                If itmTempCol.Contains(itmLot.SerialLotNumber.Trim.ToUpper) = False Then
                    itmTempCol.Add(itmLot, itmLot.SerialLotNumber.Trim.ToUpper)
                Else
                    itmTmp = itmTempCol(itmLot.SerialLotNumber.Trim.ToUpper)
                    With itmTmp
                        ' The survivor's Quantity setter rounds the sum again.
                        .Quantity += itmLot.Quantity
                    End With
                End If
            Next

            ' The list is refilled only after the loop, because the loop is enumerating this list.
            m_SerialLotsItems.Clear()
            For Each itmTmp In itmTempCol
                m_SerialLotsItems.Add(itmTmp)
            Next
            itmTempCol.Clear()
        End Function

        ''' <summary>
        ''' Counts entries, not quantity; after Consolidate it equals the number of distinct
        ''' normalised lot numbers.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return m_SerialLotsItems.Count
            End Get
        End Property

        ''' <summary>
        ''' The number is stored exactly as given, because it goes to the constructor and not to the
        ''' padding setter.
        ''' </summary>
        Public Function Add(ByVal sSerialLotNumber As String, _
                            ByVal dQuantity As Double) As ItemSerialLot
            Dim oNewSerialLot As New ItemSerialLot(sSerialLotNumber, dQuantity)

            m_SerialLotsItems.Add(oNewSerialLot)
            Return oNewSerialLot
        End Function

        ''' <summary>
        ''' Zero-based position; a position out of range throws.
        ''' </summary>
        Public ReadOnly Property Item(ByVal IndexKey As Object) As ItemSerialLot
            Get
                Return DirectCast(m_SerialLotsItems.Item(IndexKey), ItemSerialLot)
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New SerialLotItemEnumerator(m_SerialLotsItems)
        End Function

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Only records the call; the lots remain in the list.
            If Not Me.disposedValue Then
                If disposing Then
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Shares m_SerialLotsItems, so it sees Adds made during a loop, and Consolidate's Clear
        ''' ends any loop that is running.
        ''' </summary>
        Private Class SerialLotItemEnumerator
            Implements IEnumerator

            Private m_SerialLotsItems As ArrayList
            Private m_Position As Integer = -1

            Public Sub New(ByVal SerialLotItems As ArrayList)
                m_SerialLotsItems = SerialLotItems
            End Sub

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return m_SerialLotsItems(m_Position)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                m_Position += 1
                If m_Position < m_SerialLotsItems.Count Then
                    Return True
                Else
                    Return False
                End If
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                m_Position = -1
            End Sub

        End Class

    End Class

    ''' <summary>
    ''' Exposes an auto-dual COM interface with an explicit Guid. That Guid equals ClassId below, so
    ''' changing one means changing the other.
    ''' </summary>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
    <System.Runtime.InteropServices.Guid("230e9eb2-9c90-4382-965d-135f3c0ac166")> _
    Public Class ItemSerialLot
        Inherits DataStructures.SerialLotItemBase

        Public Const ClassId As String = "230e9eb2-9c90-4382-965d-135f3c0ac166"
        Public Const InterfaceId As String = "522f3625-6860-433e-af1e-99284a85b153"
        Public Const EventsId As String = "353f695b-8a82-42d4-b437-ee6f09b556dd"

        Private c_sSerialLotNumber As String
        Private c_dQty As Double

        ''' <summary>
        ''' Rounds the quantity on entry and keeps the number exactly as passed, without the padding
        ''' the property setter applies.
        ''' </summary>
        Public Sub New(ByVal SerialLotNumber As String, ByVal RecieptQuantity As Double)
            c_sSerialLotNumber = SerialLotNumber
            c_dQty = System.Math.Round(RecieptQuantity, g_iDecimalPlacesForQtyTrx)
        End Sub

        Public Property SerialLotNumber() As String
            Get
                Return c_sSerialLotNumber
            End Get
            Set(ByVal Value As String)
                ' Pads on the left with spaces to 15 characters, so "AB12" becomes 11 spaces
                ' followed by "AB12", and values of 15 or more characters are kept whole. A
                ' Nothing value throws here.
                c_sSerialLotNumber = Value.PadLeft(15, " "c)
            End Set
        End Property

        Public Property Quantity() As Double
            Get
                ' Rounded on read and write, like ItemBin.Quantity.
                Return System.Math.Round(c_dQty, g_iDecimalPlacesForQtyTrx)
            End Get
            Set(ByVal Value As Double)
                c_dQty = System.Math.Round(Value, g_iDecimalPlacesForQtyTrx)
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Abstract base holding a serial/lot entry's attributes other than its number and quantity,
    ''' which ItemSerialLot supplies. Every field has a default, so a new lot starts with empty
    ''' strings, zeros, False flags and #1/1/1753# dates.
    ''' </summary>
    Public MustInherit Class SerialLotItemBase
        Private c_dtExpirationDate As DateTime = #1/1/1753#
        ''' <summary>
        ''' ExpirationDays is stored separately from ExpirationDate, and nothing here derives one
        ''' from the other.
        ''' </summary>
        Private c_iExpirationDays As Integer = 0
        Private c_dtEffectiveDate As DateTime = #1/1/1753#
        Private c_sParentSerialLotNumber As String = ""
        Private c_lMfgBatchNo As Long = 0
        Private c_sMfgSerialLotNumber As String = ""
        Private c_sComment1 As String = ""
        Private c_sComment2 As String = ""
        ''' <summary>
        ''' HoldReason and HoldFlag are independent, and setting one does not change the other.
        ''' </summary>
        Private c_sHold_rsn As String = ""
        Private c_bHold_status_flag As Boolean = False
        Private c_bRelease_Flag As Boolean = False
        Private c_sUser_def_fld_1 As String = ""
        Private c_sUser_def_fld_2 As String = ""
        Private c_sUser_def_fld_3 As String = ""
        Private c_sUser_def_fld_4 As String = ""
        Private c_sUser_def_fld_5 As String = ""
        Private c_sUser_fld_6 As String = ""
        Private c_sUser_fld_7 As String = ""
        Private c_dUser_fld_8 As Double = 0
        Private c_dUser_fld_9 As Double = 0
        Private c_dUser_fld_10 As Double = 0
        Private c_dUser_fld_11 As Double = 0
        Private c_dUser_fld_12 As Double = 0
        Private c_dUser_fld_13 As Double = 0
        Private c_dtUser_14_date As DateTime = #1/1/1753#
        Private c_dtUser_15_date As DateTime = #1/1/1753#
        Private c_dtUser_16_date As DateTime = #1/1/1753#
        Private c_iUser_fld_17 As Int16 = 0
        Private c_iUser_fld_18 As Int16 = 0
        Private c_iUser_fld_19 As Int16 = 0
        Private c_iUser_fld_20 As Int16 = 0

        ''' <summary>
        ''' Runs implicitly before the derived constructor sets the number and quantity, and every
        ''' field keeps its declared default.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Release and HoldFlag are separate Booleans, both False by default.
        ''' </summary>
        Public Property Release() As Boolean
            Get
                Return c_bRelease_Flag
            End Get
            Set(ByVal Value As Boolean)
                c_bRelease_Flag = Value
            End Set
        End Property

        Public Property HoldFlag() As Boolean
            Get
                Return c_bHold_status_flag
            End Get
            Set(ByVal Value As Boolean)
                c_bHold_status_flag = Value
            End Set
        End Property

        Public Property HoldReason() As String
            Get
                Return c_sHold_rsn
            End Get
            Set(ByVal Value As String)
                c_sHold_rsn = Value
            End Set
        End Property

        Public Property ExpirationDate() As DateTime
            Get
                Return c_dtExpirationDate
            End Get
            Set(ByVal Value As DateTime)
                c_dtExpirationDate = Value
            End Set
        End Property

        Public Property ExpirationDays() As Integer
            Get
                Return c_iExpirationDays
            End Get
            Set(ByVal Value As Integer)
                c_iExpirationDays = Value
            End Set
        End Property

        Public Property EffectiveDate() As DateTime
            Get
                Return c_dtEffectiveDate
            End Get
            Set(ByVal Value As DateTime)
                c_dtEffectiveDate = Value
            End Set
        End Property

        ''' <summary>
        ''' A plain string; it is not checked against any other lot.
        ''' </summary>
        Public Property ParentSerialLotNumber() As String
            Get
                Return c_sParentSerialLotNumber
            End Get
            Set(ByVal Value As String)
                c_sParentSerialLotNumber = Value
            End Set
        End Property

        ''' <summary>
        ''' Both Consolidate methods that rebuild lot lists copy MfgBatchNo together with
        ''' MfgSerialLotNumber.
        ''' </summary>
        Public Property MfgBatchNo() As Long
            Get
                Return c_lMfgBatchNo
            End Get
            Set(ByVal Value As Long)
                c_lMfgBatchNo = Value
            End Set
        End Property

        Public Property MfgSerialLotNumber() As String
            Get
                Return c_sMfgSerialLotNumber
            End Get
            Set(ByVal Value As String)
                c_sMfgSerialLotNumber = Value
            End Set
        End Property

        Public Property User_def_fld_1() As String
            Get
                Return c_sUser_def_fld_1
            End Get
            Set(ByVal Value As String)
                c_sUser_def_fld_1 = Value
            End Set
        End Property

        Public Property User_def_fld_2() As String
            Get
                Return c_sUser_def_fld_2
            End Get
            Set(ByVal Value As String)
                c_sUser_def_fld_2 = Value
            End Set
        End Property

        Public Property User_def_fld_3() As String
            Get
                Return c_sUser_def_fld_3
            End Get
            Set(ByVal Value As String)
                c_sUser_def_fld_3 = Value
            End Set
        End Property

        Public Property User_def_fld_4() As String
            Get
                Return c_sUser_def_fld_4
            End Get
            Set(ByVal Value As String)
                c_sUser_def_fld_4 = Value
            End Set
        End Property

        Public Property User_def_fld_5() As String
            Get
                Return c_sUser_def_fld_5
            End Get
            Set(ByVal Value As String)
                c_sUser_def_fld_5 = Value
            End Set
        End Property

        Public Property User_fld_6() As String
            Get
                Return c_sUser_fld_6
            End Get
            Set(ByVal Value As String)
                c_sUser_fld_6 = Value
            End Set
        End Property

        Public Property User_fld_7() As String
            Get
                Return c_sUser_fld_7
            End Get
            Set(ByVal Value As String)
                c_sUser_fld_7 = Value
            End Set
        End Property

        Public Property User_fld_8() As Double
            Get
                Return c_dUser_fld_8
            End Get
            Set(ByVal Value As Double)
                c_dUser_fld_8 = Value
            End Set
        End Property

        Public Property User_fld_9() As Double
            Get
                Return c_dUser_fld_9
            End Get
            Set(ByVal Value As Double)
                c_dUser_fld_9 = Value
            End Set
        End Property

        Public Property User_fld_10() As Double
            Get
                Return c_dUser_fld_10
            End Get
            Set(ByVal Value As Double)
                c_dUser_fld_10 = Value
            End Set
        End Property

        Public Property User_fld_11() As Double
            Get
                Return c_dUser_fld_11
            End Get
            Set(ByVal Value As Double)
                c_dUser_fld_11 = Value
            End Set
        End Property

        Public Property User_fld_12() As Double
            Get
                Return c_dUser_fld_12
            End Get
            Set(ByVal Value As Double)
                c_dUser_fld_12 = Value
            End Set
        End Property

        Public Property User_fld_13() As Double
            Get
                Return c_dUser_fld_13
            End Get
            Set(ByVal Value As Double)
                c_dUser_fld_13 = Value
            End Set
        End Property

        Public Property User_14_date() As DateTime
            Get
                Return c_dtUser_14_date
            End Get
            Set(ByVal Value As DateTime)
                c_dtUser_14_date = Value
            End Set
        End Property

        Public Property User_15_date() As DateTime
            Get
                Return c_dtUser_15_date
            End Get
            Set(ByVal Value As DateTime)
                c_dtUser_15_date = Value
            End Set
        End Property

        Public Property User_16_date() As DateTime
            Get
                Return c_dtUser_16_date
            End Get
            Set(ByVal Value As DateTime)
                c_dtUser_16_date = Value
            End Set
        End Property

        ''' <summary>
        ''' Int16 user fields, so values outside -32768 to 32767 cannot be stored.
        ''' </summary>
        Public Property User_fld_17() As Int16
            Get
                Return c_iUser_fld_17
            End Get
            Set(ByVal Value As Int16)
                c_iUser_fld_17 = Value
            End Set
        End Property

        Public Property User_fld_18() As Int16
            Get
                Return c_iUser_fld_18
            End Get
            Set(ByVal Value As Int16)
                c_iUser_fld_18 = Value
            End Set
        End Property

        Public Property User_fld_19() As Int16
            Get
                Return c_iUser_fld_19
            End Get
            Set(ByVal Value As Int16)
                c_iUser_fld_19 = Value
            End Set
        End Property

        Public Property User_fld_20() As Int16
            Get
                Return c_iUser_fld_20
            End Get
            Set(ByVal Value As Int16)
                c_iUser_fld_20 = Value
            End Set
        End Property

        ''' <summary>
        ''' Both Consolidate methods that rebuild lot lists copy Comment1 and Comment2.
        ''' </summary>
        Public Property Comment1() As String
            Get
                Return c_sComment1
            End Get
            Set(ByVal Value As String)
                c_sComment1 = Value
            End Set
        End Property

        Public Property Comment2() As String
            Get
                Return c_sComment2
            End Get
            Set(ByVal Value As String)
                c_sComment2 = Value
            End Set
        End Property

    End Class
End Class
