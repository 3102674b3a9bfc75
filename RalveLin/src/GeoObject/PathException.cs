using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Path例外
    /// </summary>
    public class PathException : ApplicationException
    {
        /// <summary>
        /// 例外の種類を保持する変数
        /// </summary>
        public ExceptionType et;
        /// <summary>
        /// Path例外の新しいインスタンスを初期化する
        /// </summary>
        /// <param name="ExceptionType">例外の種類</param>
        /// <param name="msg">メッセージ</param>
        public PathException(ExceptionType ExceptionType, string msg) : base(msg) { et = ExceptionType; }
        /// <summary>
        /// 例外の種類
        /// </summary>
        public enum ExceptionType
        {
            /// <summary>
            /// 経路カーブが空
            /// </summary>
            PathIsEmtpy,
            /// <summary>
            /// 経路カーブが不正。閉じていない、または考慮できない要素を含んでいる
            /// </summary>
            PathIsInvalid,
            /// <summary>
            /// カーブの修正が不要
            /// </summary>
            NoModification,
            /// <summary>
            /// モデルの断面図を作成する際に、パスが平面内にない時
            /// </summary>
            NotPlanar
        }
    }
}
