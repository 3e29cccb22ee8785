/*
 * Holds an empty public class with a parameterless constructor that does nothing.
 */
namespace wwio
{
    public class pririrex
    {
        public pririrex()
        {
        }
    }
}
