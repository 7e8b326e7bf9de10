' A form that prints two pages on the receipt printer as two separate jobs, each with its own
' driver settings. At load it asks the APDDM object for a range of paper-source values and the
' list of bin names, and remembers the indexes of the two named bins. The print button then runs
' SetPrintMode and Print twice. The first pass prints the image page in 4-bit tone from the
' no-feed, no-cut bin. The second prints the receipt text in 1-bit tone from the feed-and-cut bin.
' m_Page is the shared state: SetPrintMode reads it to choose the settings, and pdPrint_Print
' raises it after drawing, so the call order matters.
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports com.epson.pos.driver

Public Class Form1

    ''----------------- 定数宣言 ----------------'
    ' 印字に使用するプリンタ名を宣言               '
    Private Const PRINTER_NAME As String = _
        "EPSON TM-T88V Receipt"

    ' 給紙カッタなしの用紙ソースを宣言            '
    Private Const PAPER_BIN1 As String = _
        "Document[NoFeed,NoCut]"
    ' 給紙カッタありの用紙ソースを宣言            '
    Private Const PAPER_BIN2 As String = _
        "Document[Feed,Cut]"

    'プリントモードを宣言
    Private Const APD_DM_PRINTING_BPP As Integer = &H13

    'プリントモード(多階調モード)を宣言
    Private Const ESD_DC_1_BPP As Integer = &H0
    Private Const ESD_DC_4_BPP As Integer = &H1

    ' Frees the DEVMODE handle that GetHdevmode allocates.
    Private Declare Function GlobalFree Lib "kernel32" (ByVal hMem As IntPtr) As IntPtr

    '構造体定義
    Dim m_objAPI As APDDM = New APDDM

    ''' <summary>
    ''' Declared WithEvents so that each new PrintDocument assigned here is wired to pdPrint_Print
    ''' through its Handles clause; both Form1_Load and cmdPrint_Click replace it.
    ''' </summary>
    Private WithEvents pdPrint As PrintDocument

    ''' <summary>
    ''' Starts at 0 for each run. pdPrint_Print raises it after drawing, and SetPrintMode reads it
    ''' to choose tone and bin.
    ''' </summary>
    Private m_Page As Integer

    '戻り値宣言
    Dim retVal As Integer

    ''' <summary>
    ''' Holds the values read under range id 15 at load. SetPrintMode writes the element at a bin's
    ''' index back under the same id as the paper source.
    ''' </summary>
    Private dmData() As Short

    ''' <summary>
    ''' Indexes of the matching bin names. They stay 0 when no name matches, so the first entry is
    ''' used then.
    ''' </summary>
    Private selected1 As Integer
    Private selected2 As Integer

    ''' <summary>
    ''' Any exception ends the load silently, leaving dmData and the selections as far as they were
    ''' set.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'JIS3002日本レシート券2 Paper Bin設定
        Try
            '////////////////////////////
            '//    用紙ソースセット     //
            '////////////////////////////
            pdPrint = New PrintDocument()
            pdPrint.PrinterSettings.PrinterName = PRINTER_NAME

            Dim hdevmode As IntPtr
            ' This handle is passed to OpenW and released with GlobalFree after Close.
            hdevmode = pdPrint.PrinterSettings.GetHdevmode()

            '' 論理名にて印刷可能に設定
            If (m_objAPI.OpenW(PRINTER_NAME, 1, hdevmode) = 0) Then

                ' 情報を取得
                Dim DevModePtr_W As IntPtr
                Dim HeaderSize_W As UInteger
                Dim DataSize_W As UInteger

                ' 情報を取得
                If (m_objAPI.GetRange(15, _
                                      DevModePtr_W, _
                                      HeaderSize_W, _
                                      DataSize_W) = 0) Then

                    ' HEADER[]に論理情報をコピー
                    ReDim dmData(DataSize_W)
                    ' DataSize_W is used as an element count. ReDim gives one more element than is
                    ' copied, so the last element stays 0.
                    System.Runtime.InteropServices.Marshal.Copy(DevModePtr_W, _
                                                                dmData, _
                                                                0, _
                                                                DataSize_W)

                    'すべての選択可能な Paper Binをスキャンする

                    Dim BINPtr As IntPtr
                    Dim BINHeaderSize As UInteger
                    Dim BINDataSize As UInteger

                    ' 用紙トレイ情報を取得する。
                    If (m_objAPI.GetRange(4111, _
                                          BINPtr, _
                                          BINHeaderSize, _
                                          BINDataSize) = 0) Then

                        ' 用紙トレイの個数を取得する。
                        Dim PaperBinSize As UInteger
                        ' The total byte length divided by the entry count gives the bytes per
                        ' name. For example, 128 bytes over 2 bins gives 64, so bin 1 starts at
                        ' byte 64. "/" divides as Double and the result is rounded back to
                        ' UInteger.
                        PaperBinSize = BINHeaderSize / BINDataSize

                        ' Paper Bin 名を取得するためのバッファを作成
                        Dim PaperBinNames() As Byte
                        ReDim PaperBinNames(BINHeaderSize)

                        '' PaperBin[]に用紙情報をコピー
                        Marshal.Copy(BINPtr, _
                                     PaperBinNames, _
                                     0, _
                                     BINHeaderSize)

                        ' This offset carries across loop iterations, so each bin reads the
                        ' PaperBinSize bytes that follow the previous bin.
                        Dim AllPaperBinNamesIndex As Integer = 0

                        ' すべての用紙情報をスキャンする
                        Dim PaperNumber As Integer
                        For PaperNumber = 0 To BINDataSize - 1

                            ' ReDim gives PaperBinSize + 1 bytes, and only the first PaperBinSize
                            ' are filled, so the last byte stays 0.
                            Dim OnePaperBinName() As Byte
                            Dim PaperBinIndex As Integer

                            ' 一つの用紙取得のためのバッファを作成
                            ReDim OnePaperBinName(PaperBinSize)
                            For PaperBinIndex = 0 To PaperBinSize - 1

                                ' すべてのバインを取得
                                OnePaperBinName(PaperBinIndex) = PaperBinNames(AllPaperBinNamesIndex)
                                AllPaperBinNamesIndex = AllPaperBinNamesIndex + 1
                            Next PaperBinIndex

                            'バインド名を結合する
                            Dim PaperName As String = System.Text.Encoding.Unicode.GetString(OnePaperBinName)
                            ' If several entries match, the index of the last one is kept.
                            If String.Compare(PaperName, PAPER_BIN1) = 0 Then
                                ' 給紙カッタなしの用紙ソースを列挙用紙内のインデックスに設定
                                selected1 = PaperNumber
                            End If

                            If String.Compare(PaperName, PAPER_BIN2) = 0 Then
                                ' 給紙カッタありの用紙ソースを列挙用紙内のインデックスに設定
                                selected2 = PaperNumber
                            End If
                        Next PaperNumber
                    End If
                End If
            End If

            '' 使用したポートを閉じる
            If (m_objAPI.Close() <> 0) Then

                ' Only a failing Close is reported here. Failures of OpenW or GetRange just leave
                ' the selections at their defaults.
                MessageBox.Show("Devmode API　実行中にエラーが発生しました。", "Program15", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            ' Skipped if an exception occurs earlier, since control then goes to the empty Catch.
            GlobalFree(hdevmode)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The retVal left by the second SetPrintMode decides the message in Finally. SetPrintMode can
    ''' also show its own message first.
    ''' </summary>
    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint.Click

        '戻り値初期化
        retVal = -1

        ' Assigning a new WithEvents instance rebinds pdPrint_Print to it.
        pdPrint = New PrintDocument()
        pdPrint.PrinterSettings.PrinterName = PRINTER_NAME

        Try
            '印刷処理開始
            m_Page = 0
            Call SetPrintMode(pdPrint)
            pdPrint.Print()

            ' The first page has raised m_Page to 1, so this call selects 1-bit tone and the
            ' feed-and-cut bin.
            Call SetPrintMode(pdPrint)
            pdPrint.Print()

        Catch ex As Exception
            retVal = -1
        Finally
            If retVal <> 0 Then
                MessageBox.Show("Devmode API　実行中にエラーが発生しました。", "Program15", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Page 0 uses 4-bit tone with the no-feed, no-cut bin. Later pages use 1-bit tone with the
    ''' feed-and-cut bin. The resulting DEVMODE is handed to document.PrinterSettings.
    ''' </summary>
    Private Sub SetPrintMode(ByVal document As PrintDocument)
        '戻り値初期化
        retVal = -1
        Try
            Dim printMode As UInteger
            Dim paperSource As UInteger

            '' prtする対象データに合わせる
            If m_Page = 0 Then
                printMode = ESD_DC_4_BPP
                ' The Short from dmData is widened to UInteger here.
                paperSource = dmData(selected1)
            Else
                printMode = ESD_DC_1_BPP
                paperSource = dmData(selected2)
            End If

            'アドレスを取得する
            Dim h_printMode As GCHandle = GCHandle.Alloc(printMode, GCHandleType.Pinned)
            ' Pinning gives SetData a fixed address; the UInteger is boxed, so the pinned object
            ' is a copy. ToInt32 below throws OverflowException if the address exceeds 32 bits,
            ' and the Catch turns that into an error.
            Dim h_paperSource As GCHandle = GCHandle.Alloc(paperSource, GCHandleType.Pinned)

            'ふたつのモードを設定（プリントはしない）
            Dim hdevmode As IntPtr
            ' OpenW below gets IntPtr.Zero rather than this handle, which is only released by
            ' GlobalFree at the end.
            hdevmode = document.PrinterSettings.GetHdevmode()

            ' 論理名にて印刷可能に設定
            If m_objAPI.OpenW(PRINTER_NAME, 1, IntPtr.Zero) = 0 Then

                ' The SetData calls are nested, so the paper source is written only after the tone
                ' succeeds. Either failure skips GetDevmodeW and leaves retVal at -1.
                If (m_objAPI.SetData(APD_DM_PRINTING_BPP, _
                                     h_printMode.AddrOfPinnedObject().ToInt32(), _
                                     Marshal.SizeOf(printMode)) = 0) Then

                    If (m_objAPI.SetData(15, _
                                         h_paperSource.AddrOfPinnedObject().ToInt32(), _
                                         Marshal.SizeOf(paperSource)) = 0) Then

                        '調整用情報を取得
                        Dim DevModePtr_W As IntPtr

                        DevModePtr_W = IntPtr.Zero

                        ' デフォルトプリンタのデバイスコントロール
                        ' 用のデータサイズ取得
                        Dim DataSize As UInteger
                        ' The first call, with a null pointer, only reports the needed size. Its
                        ' return value stays in retVal if DataSize is 0.
                        retVal = m_objAPI.GetDevmodeW(DevModePtr_W, DataSize)

                        If (DataSize <> 0) Then

                            DevModePtr_W = Marshal.AllocCoTaskMem(DataSize)

                            ' The second call fills the buffer just allocated.
                            If m_objAPI.GetDevmodeW(DevModePtr_W, DataSize) = 0 Then

                                '' 設定した情報をPrintDocumentに渡す
                                document.PrinterSettings.SetHdevmode(DevModePtr_W)
                                ' retVal becomes 0 only on this path. SetHdevmode has already
                                ' copied the DEVMODE into PrinterSettings, so the buffer can be
                                ' freed next.
                                retVal = 0
                            End If

                            Marshal.FreeCoTaskMem(DevModePtr_W)
                        End If
                    End If
                End If

                'PortClose;
                If m_objAPI.Close() <> 0 Then
                    MessageBox.Show("Devmode API　実行中にエラーが発生しました。", "Program15", _
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            End If

            ' These releases are skipped if an exception occurs earlier in the Try.
            h_printMode.Free()
            h_paperSource.Free()
            GlobalFree(hdevmode)
        Catch ex As Exception
            retVal = -1
        Finally
            If retVal <> 0 Then
                MessageBox.Show("Devmode API　実行中にエラーが発生しました。", "Program15", _
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
    End Sub

    '' このハンドラに関する詳細な情報は、Microsoft Visual Studio .NET Help の 'PrintPageEventArgs クラス' に含まれています。
    Private Sub pdPrint_Print(ByVal sender As Object, ByVal e As PrintPageEventArgs) Handles pdPrint.PrintPage

        '' フォント指定
        '1段目
        Dim hFont As New System.Drawing.Font("ＭＳ ゴシック", 10, FontStyle.Regular, GraphicsUnit.Point)
        'バーコード印字指定
        Dim bFont As New System.Drawing.Font("Courier New", 66)

        ' All coordinates and font heights below are in points.
        e.Graphics.PageUnit = System.Drawing.GraphicsUnit.Point

        '行間指定
        Dim x, y As Integer
        ' Each Print call yields one page, because HasMorePages is never set.
        If m_Page = 0 Then
            x = 0
            y = 0
            '' 画像表示
            e.Graphics.DrawImage(pbImage.Image, x, y, pbImage.Image.Width - 32, pbImage.Image.Height - 28)

            ' Raising m_Page here is what makes the second SetPrintMode call choose the receipt
            ' settings.
            m_Page += 1

        ElseIf pdPrint.PrinterSettings.IsValid Then

            ' GetHeight returns a Single that is rounded into the Integer, so every line step is
            ' whole points.
            Dim lineHeight As Integer = hFont.GetHeight(e.Graphics)

            x = 5
            y = 5

            '1段目印字
            e.Graphics.DrawString("○○県××市△△町1-2-3", hFont, Brushes.Black, x, y)

            y += lineHeight
            e.Graphics.DrawString("            TEL  9999-99-9999  レジ #2", hFont, Brushes.Black, x, y)

            y += lineHeight
            ' The line is drawn 2 points above y without changing y, so later lines are
            ' unaffected.
            e.Graphics.DrawString("        2007年10月23日 (火)   14：24", hFont, Brushes.Black, x, y - 2)

            ' The product is a Double that rounds back to Integer. With a 10-point line height, y
            ' moves 28 points, leaving a gap under the date.
            y += lineHeight * 2.8
            e.Graphics.DrawString("りんご                         ￥2,000", hFont, Brushes.Black, x, y)
            y += lineHeight
            e.Graphics.DrawString("ぶどう                         ￥3,000", hFont, Brushes.Black, x, y)
            y += lineHeight
            e.Graphics.DrawString("バナナ                         ￥4,000", hFont, Brushes.Black, x, y)
            y += lineHeight
            e.Graphics.DrawString("レモン                         ￥5,000", hFont, Brushes.Black, x, y)
            y += lineHeight
            e.Graphics.DrawString("夏蜜柑                         ￥6,000", hFont, Brushes.Black, x, y)

            ' With a 10-point line height this step is 32 points.
            y += lineHeight * 3.2
            e.Graphics.DrawString("小計                          ￥20,000", hFont, Brushes.Black, x, y)

            y += lineHeight
            e.Graphics.DrawString("消費税  5.0%                   ￥1,000", hFont, Brushes.Black, x, y)
            y += lineHeight
            e.Graphics.DrawString("______________________________________", hFont, Brushes.Black, x, y)

            '合計行のフォント設定
            hFont.Dispose()
            hFont = New System.Drawing.Font("ＭＳ ゴシック", 20, FontStyle.Regular, GraphicsUnit.Point)
            ' The 20-point font's height is reduced by 4 before the 1.2-line step.
            lineHeight = hFont.GetHeight(e.Graphics) - 4

            y += lineHeight * 1.2
            ' x - 1.5 is fractional, so the total is drawn at 3.5 points.
            e.Graphics.DrawString("合計       ￥21,000", hFont, Brushes.Black, x - 1.5, y)

            hFont.Dispose()
            hFont = New System.Drawing.Font("ＭＳ ゴシック", 10, FontStyle.Regular, GraphicsUnit.Point)
            lineHeight = hFont.GetHeight(e.Graphics)

            ' With the 10-point font and height restored, the gap before the payment lines is 3.85
            ' lines.
            y += lineHeight * 3.85
            e.Graphics.DrawString("お預り                        ￥25,000", hFont, Brushes.Black, x, y)
            y += lineHeight
            e.Graphics.DrawString("お釣り                         ￥4,000", hFont, Brushes.Black, x, y)

            y += lineHeight

            ' The digits are drawn as text in the 66-point Courier New font, 11 points right of x
            ' and 4 points below y.
            e.Graphics.DrawString("012345678901", bFont, Brushes.Black, x + 11, y + 4)

            m_Page += 1
        Else
            ' The page ends without anything drawn on it.
            MessageBox.Show("プリンタを利用できません。", "Program15", _
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        ' This disposes whichever 10-point font is current; earlier instances were disposed when
        ' they were replaced.
        hFont.Dispose()
        bFont.Dispose()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub
End Class
