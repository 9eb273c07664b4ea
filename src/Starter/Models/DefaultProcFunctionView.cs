/*
 * Names one procedure or function that updateThread creates as a stub when missing.
 */
namespace Starter.Models
{
    public class DefaultProcFunctionView
    {
        /// <summary>
        /// proc , func
        /// </summary>
        public string Type { get; set; }
        public string Name { get; set; }
    }
}
