/*
 * Lets the user choose an alignment or a profile and returns its ObjectId, with ObjectId.Null
 * meaning the choice was cancelled. An alignment is first picked in the drawing and falls back to
 * a list window, while a profile comes only from a list window. Both windows receive the caller's
 * open transaction and report their result through their DataContext.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.Civil.ApplicationServices;
using Alignment = Autodesk.Civil.DatabaseServices.Alignment;

namespace AlignmentCalc._Utils
{
    internal class Window
    {
        // 線形を選択
        public static ObjectId GetSelectedAlignmentId(CivilDocument civDoc, Editor ed, Transaction ts)
        {
            #region Input from the selection

            // 選択して選ぶためのプロンプト設定
            var promptEntOptions = new PromptEntityOptions("\n 線形を選択 <または ENTER を押してリストから選択>");
            promptEntOptions.SetRejectMessage("\n 線形を選択してください。");
            // Passing true as the exact-match flag limits picks to the Alignment class itself;
            // picking any other entity shows the reject message.
            promptEntOptions.AddAllowedClass(typeof(Alignment), true);

            // ユーザーが線形を CAD 図面上でクリックするまで待機する
            var promptEntRes = ed.GetEntity(promptEntOptions);

            // PromptStatus.OK の場合
            if (promptEntRes.Status == PromptStatus.OK)
            {
                return promptEntRes.ObjectId;
            }
            #endregion

            // それ以外の場合はリストから選択する画面へ進む
            #region Input from the list

            var window = new AlignmentCalc._Windows.AlignmentWindow(civDoc, ts);
            // Any prompt status other than OK, including Enter with no pick, leads to this list
            // window.
            window.ShowDialog();

            var winData = window.DataContext as AlignmentCalc._Windows.AlignmentWindow;
            // キャンセル時は以後の処理を行わない
            if (winData.Status != AlignmentCalc._Windows.SelectionWindowStatus.OK)
            {
                return ObjectId.Null;
            }

            // リストから選択した線形の ID を返す
            return winData.SelectedIdName.Id;
            #endregion
        }

        // 縦断線を選択
        public static ObjectId GetSelectedProfileId(CivilDocument civDoc, Editor ed, Transaction ts)
        {
            #region Input from the list

            var window = new AlignmentCalc._Windows.ProfileWindow(civDoc, ts);
            window.ShowDialog();

            // Only an OK status yields an id. Closing the window any other way returns
            // ObjectId.Null, which Elevation.Execute checks before opening the profile.
            var winData = window.DataContext as AlignmentCalc._Windows.ProfileWindow;
            // キャンセル時は以後の処理を行わない
            if (winData.Status != AlignmentCalc._Windows.SelectionWindowStatus.OK)
            {
                return ObjectId.Null;
            }

            // リストから選択した縦断線の ID を返す
            return winData.SelectedIdName.Id;
            #endregion
        }
    }
}
