/*
 * Abstract base that stores one unsigned 64-bit value, set only at construction.
 */
namespace API_Interface.DOM
{

    public abstract class Uda
    {
        private readonly ulong UdaValue;
        public Uda(ulong udaValue)
        {
            UdaValue = 0;
            UdaValue = udaValue;
        }
    }
}
