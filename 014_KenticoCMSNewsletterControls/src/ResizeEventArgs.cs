using System;

namespace Kentico.CMS.NewsletterControls
{
    /// <summary>
    /// Event arguments of the resize event.
    /// </summary>
    public class ResizeEventArgs : EventArgs
    {
        private ResizeResultEnum mResult;


        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="result">Resize result</param>
        public ResizeEventArgs(ResizeResultEnum result)
        {
            // Undefined numeric values cast to the enum are mapped to Unknown, so Result is always
            // a defined member.
            if (Enum.IsDefined(typeof(ResizeResultEnum), result))
            {
                this.mResult = result;
            }
            else
            {
                this.mResult = ResizeResultEnum.Unknown;
            }
        }


        /// <summary>
        /// Resize result.
        /// </summary>
        public ResizeResultEnum Result
        {
            get
            {
                return this.mResult;
            }
        }
    }
}
