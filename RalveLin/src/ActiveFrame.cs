/*
 * Holds one process-wide static IFrame that any code can read or replace.
 */
namespace RalveLin;

public class ActiveFrame
{
    public static IFrame Frame;
}
