' Keeps bin-to-bin transfer entries, each with a from-bin, a to-bin, a quantity and its own
' ItemSerialLots list. ItemBinsTransfer appends entries through add. Its Consolidate merges
' entries with the same normalised from/to pair, moves their lots onto the surviving entry, and
' then consolidates each survivor's lots by number. ItemBinTransfer rounds its quantity to
' g_iDecimalPlacesForQtyTrx places on read and write.
Partial Public Class DataStructures
    <ComClass(ItemBinsTransfer.ClassId, ItemBinsTransfer.InterfaceId, ItemBinsTransfer.EventsId)> _
    Public Class ItemBinsTransfer
        Implements System.Collections.IEnumerable

        Public Const ClassId As String = "976f8ead-3883-455b-95f5-35be37e8ea5e"
        Public Const InterfaceId As String = "2ffb2063-91ae-46e7-a16d-6d88426dae35"
        Public Const EventsId As String = "ce6cef64-6c7c-4c48-ba50-7180bb48f45b"

        ''' <summary>
        ''' Transfers are kept in insertion order; Consolidate replaces the contents with one entry
        ''' per from/to pair.
        ''' </summary>
        Private m_Bins As New ArrayList

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Bins.Count
            End Get
        End Property

        ''' <summary>
        ''' Position-based enumerator over the live list, starting at -1; Current throws before the
        ''' first MoveNext and after the last.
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

        ''' <summary>
        ''' Merges transfers keyed on the trimmed, upper-cased from-bin, a tab and the to-bin,
        ''' keeping the first transfer for each key and the order of first appearance. Example:
        ''' "A1"→"B2" 4 and " a1"→"b2 " 1 become "A1"→"B2" 5. A Nothing bin number throws. Returns
        ''' Nothing.
        ''' </summary>
        Public Function Consolidate()
            Dim itmTmp As DataStructures.ItemBinTransfer
            Dim itmTempCol As New Collection
            Dim bLotSerialMfgMismatch As Boolean = True
            Dim dpreviousMfg As String = ""
            Dim colSerialLots As New Collection

            For Each itmBin As DataStructures.ItemBinTransfer In m_Bins
                ' The vbTab between the two bin numbers keeps apart pairs that would otherwise
                ' join into the same text, such as "A"+"BC" and "AB"+"C".
                If itmTempCol.Contains(itmBin.FromBinNumber.Trim.ToUpper & vbTab & itmBin.ToBinNumber.Trim.ToUpper) = False Then
                    itmTempCol.Add(itmBin, itmBin.FromBinNumber.Trim.ToUpper & vbTab & itmBin.ToBinNumber.Trim.ToUpper)
                    colSerialLots = New Collection
                Else
                    bLotSerialMfgMismatch = True
                    If bLotSerialMfgMismatch = False Then
                        itmTempCol.Add(itmBin, itmBin.FromBinNumber.Trim.ToUpper)
                    Else
                        ' Fetches the earlier transfer with this pair, and its quantity and lots
                        ' absorb the current entry, which is then left out of the rebuilt list.
                        itmTmp = itmTempCol(itmBin.FromBinNumber.Trim.ToUpper & vbTab & itmBin.ToBinNumber.Trim.ToUpper)
                        With itmTmp
                            ' Reads both rounded quantities and stores their sum rounded; with two
                            ' places, 1.25 + 0.5 stores 1.75.
                            .Quantity += itmBin.Quantity
                            'Add new serial lot to previous bin transfer SLs
                            If Not itmBin.SerialLotNumbers Is itmTmp.SerialLotNumbers Then
                            ' This loop runs only when the two transfers hold different lot lists.
                            ' Enumerating a list while adding to it would never end, because the
                            ' enumerator checks Count again after every Add.
                            For Each Lot As DataStructures.ItemSerialLot In itmBin.SerialLotNumbers
                                ' Each lot is recreated on the survivor's list with the same
                                ' number and quantity, and the listed attributes are copied onto
                                ' it; the source lot objects are not reused.
                                With itmTmp.SerialLotNumbers.Add(Lot.SerialLotNumber, Lot.Quantity)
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
                                    .MfgBatchNo = Lot.MfgBatchNo
                                    .MfgSerialLotNumber = Lot.MfgSerialLotNumber
                                End With
                            Next
                            End If

                        End With
                    End If

                End If
            Next

            ' The list is rebuilt only once the loop has finished enumerating m_Bins.
            m_Bins.Clear()
            For Each itmBin As DataStructures.ItemBinTransfer In itmTempCol
                m_Bins.Add(itmBin)
                ' Lots are merged after the transfer is added back, so each survivor's list holds
                ' one lot per normalised number.
                itmBin.SerialLotNumbers.Consolidate()
            Next
            itmTempCol.Clear()
        End Function

        ''' <summary>
        ''' Appends without merging, so a repeated from/to pair stays a separate entry until
        ''' Consolidate runs.
        ''' </summary>
        Public Function add(ByVal sFromBinNumber As String, _
                            ByVal sToBinNumber As String, _
                            ByVal dQuantity As Double) As ItemBinTransfer
            Dim oNewBinItem As New ItemBinTransfer(sFromBinNumber, sToBinNumber, dQuantity)

            m_Bins.Add(oNewBinItem)
            Return oNewBinItem
        End Function


        ''' <summary>
        ''' Zero-based position; a position out of range throws.
        ''' </summary>
        Public ReadOnly Property Item(ByVal IndexKey As Object) As ItemBinTransfer
            Get
                Return DirectCast(m_Bins.Item(IndexKey), ItemBinTransfer)
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New BinEnumerator(m_Bins)
        End Function


    End Class

    ''' <summary>
    ''' One transfer line: from-bin, to-bin, quantity and the lots moved with it. Its lot list
    ''' starts empty.
    ''' </summary>
    <ComClass(ItemBinTransfer.ClassId, ItemBinTransfer.InterfaceId, ItemBinTransfer.EventsId)> _
    Public Class ItemBinTransfer

        Public Const ClassId As String = "37a341bc-1043-48c2-b9c2-cdf07b969e59"
        Public Const InterfaceId As String = "bc93f902-4101-4fd2-af90-b0e9a701fc11"
        Public Const EventsId As String = "eb05dcaf-93c5-4421-9bcf-ce7c053928cd"

        Private c_sFromBinNumber As String
        Private c_sToBinNumber As String

        Private c_dQty As Double
        ''' <summary>
        ''' Each transfer gets its own lot list unless the setter assigns a shared one.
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
        ''' Stores the quantity unrounded, unlike ItemBin. The Quantity getter rounds on every read,
        ''' so with two places a transfer built with 1.004 reads as 1.0.
        ''' </summary>
        Public Sub New(ByVal FromBinNumber As String, ByVal ToBinNumber As String, ByVal Quantity As Double)
            c_sFromBinNumber = FromBinNumber
            c_sToBinNumber = ToBinNumber
            c_dQty = Quantity
        End Sub

        ''' <summary>
        ''' Neither bin number is normalised here; only Consolidate's key trims and upper-cases
        ''' them.
        ''' </summary>
        Public Property FromBinNumber() As String
            Get
                Return c_sFromBinNumber
            End Get
            Set(ByVal Value As String)
                c_sFromBinNumber = Value
            End Set
        End Property
        Public Property ToBinNumber() As String
            Get
                Return c_sToBinNumber
            End Get
            Set(ByVal Value As String)
                c_sToBinNumber = Value
            End Set
        End Property
        ''' <summary>
        ''' Rounded on read and write. The stored value itself is rounded only once the setter has
        ''' been used.
        ''' </summary>
        Public Property Quantity() As Double
            Get
                Return System.Math.Round(c_dQty, g_iDecimalPlacesForQtyTrx)
            End Get
            Set(ByVal Value As Double)
                c_dQty = System.Math.Round(Value, g_iDecimalPlacesForQtyTrx)
            End Set
        End Property

    End Class

End Class
