/*
 * Pairs an error byte with its text; DoEndOfDay picks ErrorDescription by matching ErrorByte.
 */
namespace ZVT
{
    /// <summary>
    /// error codes
    /// </summary>
    class ErrorCode
    {
        public byte ErrorByte
        {
            get;
            set;
        }

        public string ErrorDescription
        {
            get;
            set;
        }
    }
}
