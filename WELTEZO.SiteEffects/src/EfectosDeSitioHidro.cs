/*
 * Holds two byte values, FE and FR, set from the constructor's Exposicion and Rugosidad arguments;
 * Iguala overwrites both with another instance's values.
 */
using System;

namespace WELTEZO.SiteEffects
{
    [CLSCompliant(true)]
    public class EfectosDeSitioHidro
    {
        public byte FE;
        public byte FR;

        public void Iguala(EfectosDeSitioHidro EH)
        {
            FE = EH.FE;
            FR = EH.FR;
        }

        #region constructors

        public EfectosDeSitioHidro(byte Exposicion, byte Rugosidad) : base()
        {
            FE = Exposicion;
            FR = Rugosidad;
        }

        #endregion
    }
}
