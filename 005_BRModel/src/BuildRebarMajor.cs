/*
 * Subclasses MajorApplication with an empty constructor and an OpenToptip override that ignores
 * its context and does nothing.
 */
using EduAPI.External;

namespace BRModel
{
    public class BuildRebarMajor : MajorApplication
    {
        public BuildRebarMajor()
        {
        }

    public override void OpenToptip(ActivityContext context)
    {
    }
    }
}
