/*
 * Carries one progress report to a CreatorProgressEventHandler. The stage, page number and page
 * total are fixed when the object is created, and Stop is the only value a handler can change, so
 * the code raising the event reads Stop back after the call.
 */
using System;

namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 進行状況イベントの引数（Stop を true にすると処理を中止する）
    /// </summary>
    public class CreatorProgressEventArgs : EventArgs
    {
        private readonly ProgressType progressType;
        private readonly int pageNumber;
        private readonly int totalPage;
        /// <summary>
        /// Starts with the constructor's value; the Stop setter is its only other writer.
        /// </summary>
        private bool stop;

        public CreatorProgressEventArgs(ProgressType progressType, int pageNumber, int totalPage, bool stop)
        {
            this.progressType = progressType;
            this.pageNumber = pageNumber;
            this.totalPage = totalPage;
            this.stop = stop;
        }

        /// <summary>
        /// 処理の段階
        /// </summary>
        public ProgressType ProgressType
        {
            get { return progressType; }
        }

        /// <summary>
        /// 書き出したページ（1 から）
        /// </summary>
        public int PageNumber
        {
            get { return pageNumber; }
        }

        /// <summary>
        /// 全ページ数
        /// </summary>
        public int TotalPage
        {
            get { return totalPage; }
        }

        /// <summary>
        /// 中止する
        /// </summary>
        public bool Stop
        {
            get { return stop; }
            set { stop = value; }
        }
    }
}
