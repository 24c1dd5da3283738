/*
 * Holds the add-in's user-facing messages and its export path. Most message helpers show a warning
 * box, while the two angular-unit helpers throw NotImplementedException carrying their text
 * instead. SaveToExcel asks for a file, writes a one-sheet workbook, and hands that sheet to
 * SaveToCsv, which writes a CSV only for three titles. Each save step turns an IOException into an
 * open-file message instead of letting it escape.
 */
using ClosedXML.Excel;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Windows = System.Windows;

namespace AlignmentCalc._Utils
{
    public static class IO
    {
        public static void UrgeImportWithJtool()
        {
            Windows.MessageBox.Show(
                "IntermediatePnts が複数あります。複数線形を同時に読み込んでいると思われます。" +
                "「国総研交換標準読み込み」を使って LandXML を読み直してください。",
                "エラー", Windows.MessageBoxButton.OK);
        }

        public static void UrgeAddStation()
        {
            Windows.MessageBox.Show(
                "CgPoints の Feature 内で累加距離標 (sta) がきちんと定義されていません。\n" +
                "線形中間点を再計算して出力します。",
                "注意", Windows.MessageBoxButton.OK);
        }

        public static void UrgeSetPointGroupsForWidthStake()
        {
            Windows.MessageBox.Show(
                "幅杭用の PointGroup が定義されていません。下記が必要です。\n" +
                "・\"WidthStakePnts-{番号}\" を名称とする PointGroup を作成する。\n" +
                "・PointGroup の説明に \"線形名={線形の名称}\" を記載する。",
                "注意", Windows.MessageBoxButton.OK);
        }

        public static void UrgeImportWithCorrectAngularUnits()
        {
            // Throws rather than showing a box, so the caller's work stops here unless something
            // above catches the exception.
            throw new NotImplementedException(
                "LandXML 読み込みデータの angularUnit は、小数 または 小数 DMS 以外のフォーマットには対応していません。");
        }

        public static void UrgeExportWithCorrectAngularUnits()
        {
            throw new NotImplementedException(
                "LandXML 書き出しデータの angularUnit は、小数 以外のフォーマットには対応していません。" +
                "「LandXML の書き出しの設定」から設定を変更してください。");
        }

        public static void SaveToExcel(string title, List<string> entityName, List<string> header, dynamic body)
        {
            var sfd = new Microsoft.Win32.SaveFileDialog();
            sfd.Filter = "Excel シート (*.xlsx; *.xlsm) | *.xlsx; *.xlsm | All files(*.*) | *.*";
            sfd.Title = $"{title} を出力する Excel シートを選択";
            sfd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);

            // ShowDialog returns a nullable bool. False or null means the dialog closed without a
            // file, and the export ends with nothing written.
            if (sfd.ShowDialog() != true)
            {
                return;
            }

            try
            {
                // Covers the workbook save. A locked CSV is reported separately inside SaveToCsv
                // and never reaches this catch.
                SaveToExcelSuccess(sfd.FileName, title, entityName, header, body);
            }
            catch (IOException)
            {
                Windows.MessageBox.Show(
                    "Excel ファイルが開いています。ファイルを閉じてから、再実行してください。",
                    "エラー", Windows.MessageBoxButton.OK);
            }
        }

        private static void SaveToExcelSuccess(
            string excelName, string title, List<string> entityName, List<string> header, dynamic body)
        {
            using (var wb = new XLWorkbook())
            {
                // 初期の Sheet1 を削除する
                if (wb.TryGetWorksheet("Sheet1", out var _))
                {
                    // Deleting and re-adding the sheet leaves an empty sheet named Sheet1 as the
                    // only target.
                    wb.Worksheet("Sheet1").Delete();
                }

                var worksheet = wb.AddWorksheet("Sheet1");
                // The transposed inserts lay each list across one row: the entity name in row 1
                // and the headers in row 3, with row 2 left blank. The body starts at row 4, one
                // row per element.
                worksheet.Cell("A1").InsertData(entityName, true);
                worksheet.Cell("A3").InsertData(header, true);
                worksheet.Cell("A4").InsertData(body);

                wb.SaveAs(excelName);
                // The success message appears before the CSV step, so any CSV message follows it.
                Windows.MessageBox.Show($"{title} を Excel に保存しました。", "正常", Windows.MessageBoxButton.OK);

                // The CSV path swaps the extension, e.g. C:\out\a.xlsm becomes C:\out\a.csv; a
                // name in upper case or with no extension gets .csv just the same.
                SaveToCsv(Path.ChangeExtension(excelName, ".csv"), title, worksheet);
            }
        }

        private static void SaveToCsv(string csvName, string title, IXLWorksheet worksheet)
        {
            // Any other title, such as the elevation report's, returns here with no file and no
            // message.
            if (!(title == "線形中間点" || title == "拡幅リスト" || title == "幅杭リスト") || worksheet == null)
            {
                // csv には保存しない
                return;
            }

            try
            {
                SaveToCsvSuccess(csvName, title, worksheet);
            }
            catch (IOException)
            {
                Windows.MessageBox.Show(
                    "csv ファイルが開いています。ファイルを閉じてから、再実行してください。",
                    "エラー", Windows.MessageBoxButton.OK);
            }
        }

        private static void SaveToCsvSuccess(string csvName, string title, IXLWorksheet worksheet)
        {
            // RowsUsed leaves out the blank row 2. Each line is cut at its own row's last used
            // cell, so rows of different width give lines with different field counts. Cell text
            // is joined with commas as it stands.
            var csv = worksheet.RowsUsed().Select(
                row => string.Join(",", row.Cells(1, row.LastCellUsed().Address.ColumnNumber).Select(cell => cell.GetString())));

            // BOM 付き UTF8 で保存する
            File.WriteAllLines(csvName, csv, new UTF8Encoding(encoderShouldEmitUTF8Identifier: true));

            Windows.MessageBox.Show($"{title} を csv に保存しました。", "正常", Windows.MessageBoxButton.OK);
        }
    }
}
