/*
 * Holds a table of amplification factors indexed by earthquake type, acceleration level and
 * period, with every dimension 1-based and slot 0 allocated but rejected by the checked accessors.
 * The constructors size the table either from explicit counts or from the highest index of the
 * given level and period arrays. The counts are always read back from the table's own dimensions.
 * SetFTValue and GetFTValue access single cells, HazUnitaria and HazNula fill the table, and
 * Iguala makes an independent copy. GetAmplitude interpolates between levels and averages across
 * types at one period index. FTFuera builds a one-type, one-level table from closed-form soil
 * curves.
 */
using System;
using System.Runtime.CompilerServices;

namespace WELTEZO.SiteEffects
{
    [CLSCompliant(true)]
    public class FTSitioSismo
    {
        /// <summary>
        /// Site period, kept only for callers; no computation in this class reads it, though Iguala
        /// carries it over.
        /// </summary>
        private double Ts;
        /// <summary>
        /// Soil class code; FTFuera sets it to 1, 2 or 3.
        /// </summary>
        private byte Suelo;

        //[NumTipos, NumNiveles, NumPeriodos]
        private Single[, ,] FT = null;
        /// <summary>
        /// Tabulated periods at indices 1..NumPeriodos; its length matches the third dimension of
        /// FT in both constructors and in Iguala.
        /// </summary>
        private double[] Periodos = null;
        /// <summary>
        /// Level accelerations at indices 1..NumNiveles; GetAmplitude's bracket search expects them
        /// in ascending order.
        /// </summary>
        private double[] Acel = null;

        #region constructors

        /// <summary>
        /// Each dimension gets one extra slot so that indices 1..N are usable; all values start at
        /// 0 from array default initialization.
        /// </summary>
        public FTSitioSismo(int newNumTipos, int newNumNiveles, int newNumPeriodos) : base()
        {
            Ts = 0;
            Suelo = 0;
            // Example: counts (2, 3, 5) give a 3x4x6 array, so NumTiposSismo is 2, NumNiveles is 3
            // and NumPeriodos is 5.
            FT = new Single[newNumTipos + 1, newNumNiveles + 1, newNumPeriodos + 1];
            Periodos = new double[newNumPeriodos + 1];
            Acel = new double[newNumNiveles + 1];
        }

        public FTSitioSismo(int newNumTipos, double[] newAcel, double[] newPeriodos) : base()
        {
            int NPeriodos;
            int NNiveles;
            int i;
            int j;

            Ts = 0;
            Suelo = 0;

            // UBound returns the highest index, so a level array of length 4 gives 3 levels;
            // element 0 is copied as well but is never read as a level.
            NNiveles = Microsoft.VisualBasic.Information.UBound(newAcel, 1);
            NPeriodos = Microsoft.VisualBasic.Information.UBound(newPeriodos, 1);

            FT = new Single[newNumTipos + 1, NNiveles + 1, NPeriodos + 1];
            Periodos = new double[NPeriodos + 1];
            Acel = new double[NNiveles + 1];

            // copiamos los periodos
            for (j = 0; j <= NPeriodos; j++)
            {
                Periodos[j] = newPeriodos[j];
            }

            // Copiamos las aceleraciones
            for (i = 0; i <= NNiveles; i++)
            {
                Acel[i] = newAcel[i];
            }

            // Starts with all factors at zero.
            HazNula();
        }
        #endregion

        #region properties
        public Double PeriodoDeSitio
        {
            get
            {
                return Ts;
            }
            set
            {
                Ts = value;
            }
        }

        public byte TipoDeSuelo
        {
            get
            {
                return Suelo;
            }
            set
            {
                Suelo = value;
            }
        }

        public int NumPeriodos
        {
            get
            {
                if (FT == null)
                {
                    return 0;
                }
                else
                {
                    // The highest index of the third dimension equals the usable period count,
                    // because the array was sized as count + 1.
                    return Microsoft.VisualBasic.Information.UBound(FT, 3);
                }
            }
        }

        public int NumNiveles
        {
            get
            {
                if (FT == null)
                {
                    return 0;
                }
                else
                {
                    return Microsoft.VisualBasic.Information.UBound(FT, 2);
                }
            }
        }

        public int NumTiposSismo
        {
            get
            {
                if (FT == null)
                {
                    return 0;
                }
                else
                {
                    return Microsoft.VisualBasic.Information.UBound(FT, 1);
                }
            }
        }

        [IndexerName("Periodo")]
        public double this[int index]
        {
            get
            {
                // Slot 0 exists but is refused, which keeps the indexer consistent with the
                // 1-based counts.
                if (index > 0 && index <= NumPeriodos)
                {
                    return Periodos[index];
                }
                else
                {
                    throw new IndexOutOfRangeException("From Periodo");
                }
            }
        }
        #endregion

        #region publicmethods
        public void SetFTValue(int iTipo, int iNivel, int iPeriodo, double z)
        {

            // The same three range checks guard GetFTValue, so neither method ever touches slot 0
            // or indexes beyond the counts.
            if (iTipo < 1 | iTipo > NumTiposSismo)
            {
                throw new IndexOutOfRangeException();
            }

            if (iNivel < 1 | iNivel > NumNiveles)
            {
                throw new IndexOutOfRangeException();
            }

            if (iPeriodo < 1 | iPeriodo > NumPeriodos)
            {
                throw new IndexOutOfRangeException();
            }

            // Narrowing to Single keeps only about seven significant digits, so a value read back
            // can differ slightly from z.
            FT[iTipo, iNivel, iPeriodo] = (Single)z;

        }

        public Single GetFTValue(int iTipo, int iNivel, int iPeriodo)
        {

            if (iTipo < 1 | iTipo > NumTiposSismo)
            {
                throw new IndexOutOfRangeException();
            }

            if (iNivel < 1 | iNivel > NumNiveles)
            {
                throw new IndexOutOfRangeException();
            }

            if (iPeriodo < 1 | iPeriodo > NumPeriodos)
            {
                throw new IndexOutOfRangeException();
            }

            return FT[iTipo, iNivel, iPeriodo];
        }

        public void HazUnitaria()
        {
            int iPeriodo;
            int iNivel;
            int iTipo;

            // Index 0 is included so that every cell is set to 1.
            for (iPeriodo = 0; iPeriodo <= NumPeriodos; iPeriodo++)
            {
                for (iNivel = 0; iNivel <= NumNiveles; iNivel++)
                {
                    for (iTipo = 0; iTipo <= NumTiposSismo; iTipo++)
                    {
                        FT[iTipo, iNivel, iPeriodo] = 1;
                    }
                }
            }
        }

        public void HazNula()
        {
            int iPeriodo;
            int iNivel;
            int iTipo;

            for (iPeriodo = 0; iPeriodo <= NumPeriodos; iPeriodo++)
            {
                for (iNivel = 0; iNivel <= NumNiveles; iNivel++)
                {
                    for (iTipo = 0; iTipo <= NumTiposSismo; iTipo++)
                    {
                        FT[iTipo, iNivel, iPeriodo] = 0;
                    }
                }
            }
        }

        /// <summary>
        /// Resizes this object to ES's shape, whatever its own shape was before; ES must not be
        /// null.
        /// </summary>
        public void Iguala(FTSitioSismo ES)
        {
            int i;
            int j;
            int k;
            // Suelo is not copied. The arrays are new copies, so later changes to ES do not affect
            // this object.
            Ts = ES.Ts;

            // The copy includes slot 0 of every dimension, so unused cells are carried over too.
            FT = new Single[ES.NumTiposSismo + 1, ES.NumNiveles + 1, ES.NumPeriodos + 1];

            for (i = 0; i <= ES.NumPeriodos; i++)
            {
                for (j = 0; j <= ES.NumNiveles; j++)
                {
                    for (k = 0; k <= ES.NumTiposSismo; k++)
                    {
                        FT[k, j, i] = ES.FT[k, j, i];
                    }
                }
            }

            Acel = new double[ES.NumNiveles + 1];

            for (i = 0; i <= ES.NumNiveles; i++)
            {
                Acel[i] = ES.Acel[i];
            }

            Periodos = new double[ES.NumPeriodos + 1];

            for (i = 0; i <= ES.NumPeriodos; i++)
            {
                Periodos[i] = ES.Periodos[i];
            }

        }

        /// <summary>
        /// Interpolates linearly between the acceleration levels that bracket nivelAceleracion,
        /// then averages over the earthquake types. TipoSismo 0 means all types. Outside the range
        /// of levels, the value is clamped to the end level.
        /// </summary>
        public double GetAmplitude(int JPeriodo, double nivelAceleracion, int TipoSismo = 0)
        {
            double mvarAmplitude;
            int i;
            int iNivelInf = default;
            int iNivelSup = default;
            int IniTipoSismo;
            int FinTipoSismo;
            double mvarDif1;
            double mvarDif2;
            double mvarFT1;
            double mvarFT2;

            // A nonzero TipoSismo selects that one type, and JPeriodo is used directly as the
            // third index of FT.
            if (TipoSismo == 0)
            {
                IniTipoSismo = 1;
                FinTipoSismo = NumTiposSismo;
            }
            else
            {
                IniTipoSismo = TipoSismo;
                FinTipoSismo = TipoSismo;
            }

            // With a single level there is nothing to interpolate between.
            if (NumNiveles == 1)
            {
                iNivelSup = 1;
                iNivelInf = iNivelSup;
            }
            else
            {
                // Below the first level the first level alone is used. Example: levels {0.1, 0.3}
                // with 0.05 use level 1.
                if (nivelAceleracion <= Acel[1])
                {
                    iNivelSup = 1;
                    iNivelInf = 1;
                }
                else
                {
                    // At or above the last level, the last level alone is used, with no
                    // extrapolation.
                    if (nivelAceleracion >= Acel[NumNiveles])
                    {
                        iNivelSup = NumNiveles;
                        iNivelInf = NumNiveles;
                    }
                    else
                    {

                        for (i = 1; i <= NumNiveles - 1; i++)
                        {
                            // Brackets are half-open (Acel[i], Acel[i+1]], so a value equal to a
                            // level takes the lower bracket with a weight of 1 on the upper level.
                            if (nivelAceleracion > Acel[i] & nivelAceleracion <= Acel[i + 1])
                            {
                                iNivelInf = i;
                                iNivelSup = iNivelInf + 1;
                                break;
                            }
                        }
                    }
                }
            }


            // Equal indices come from a single level or from clamping, and the level's factors are
            // averaged with no weighting. Example: two types with 1.2 and 1.6 give 1.4.
            if (iNivelInf == iNivelSup)
            {
                mvarAmplitude = 0;

                for (i = IniTipoSismo; i <= FinTipoSismo; i++)
                {
                    mvarAmplitude += FT[i, iNivelSup, JPeriodo];
                }

                return mvarAmplitude / (FinTipoSismo - IniTipoSismo + 1);
            }

            // This is the weight of the upper level. Example: levels 0.1 and 0.3 with a level of
            // 0.25 give 0.75 on the upper level and 0.25 on the lower.
            mvarDif2 = (nivelAceleracion - Acel[iNivelInf]) / (Acel[iNivelSup] - Acel[iNivelInf]);
            // The lower level gets the complementary weight, so both weights add up to 1.
            mvarDif1 = 1 - mvarDif2;
            mvarAmplitude = 0;

            for (i = IniTipoSismo; i <= FinTipoSismo; i++)
            {
                mvarFT1 = FT[i, iNivelInf, JPeriodo];
                mvarFT2 = FT[i, iNivelSup, JPeriodo];
                // Each type contributes its own interpolated value, and the division below turns
                // the sum into the mean over the selected types.
                mvarAmplitude += mvarDif1 * mvarFT1 + mvarDif2 * mvarFT2;
            }

            return mvarAmplitude / (FinTipoSismo - IniTipoSismo + 1);
        }

        /// <summary>
        /// Dada una condición de suelo (entre 0 y 4), genera un Objeto FTSitiosismo con sus valores de amplificación
        /// </summary>
        /// <param name="Suelo">Puede tomar los valores del 0 al 4</param>
        /// <param name="Testr">Array con los periodos donde se desean los valores de FT</param>
        /// <returns></returns>
        public static FTSitioSismo FTFuera(byte Suelo, Double[] Testr)
        {
            // Builds a table with one type and one level, so every curve value lands in level 1
            // for each period index 1..NumPeriodos.
            FTSitioSismo Esf;
            // The levels are {0, 1} with slot 0 unused, so there is one level and one type.
            double[] Acelr = { 0, 1 };
            // Testr is 1-based, so its element 0 is ignored for the factors.
            Esf = new FTSitioSismo(1, Acelr, Testr);

            switch (Suelo)
            {
                case 1:
                    // Every factor is 1, so the clamp further down leaves this table unchanged.
                    Esf.HazUnitaria();
                    Esf.Suelo = 1;
                    break;

                case 2:
                    for (int i = 1; i <= Esf.NumPeriodos; i++)
                    {
                        for (int j = 1; j <= Esf.NumNiveles; j++)
                        {
                            for (int k = 1; k <= Esf.NumTiposSismo; k++)
                            {
                                // This is a rational function of the period divided by a second
                                // one, which the soil 3 curve shares. At a period of 0 it gives 1
                                // / 1 = 1.
                                Esf.FT[k, j, i]
                                    = (Single)((1d + 23d * Math.Pow(Esf.Periodos[i], 1.8d))
                                               / (1d + 22d * Math.Pow(Esf.Periodos[i], 3.35d))
                                                 / ((1d + 25d * Math.Pow(Esf.Periodos[i], 1.5d))
                                                     / (1d + 35d * Math.Pow(Esf.Periodos[i], 2.94d)))
                                       );
                            }
                        }
                    }
                    Esf.Suelo = 2;
                    break;

                case 3:
                // Soils 0, 3 and 4 share the same curve and are reported as soil 3. Any other
                // value leaves the factors at 0, which the clamp below then raises to 1.
                case 0:
                case 4:
                    // Same shared divisor as soil 2 with a different numerator curve. At a period
                    // of 0 it gives 0.9 / 1 = 0.9, which the clamp raises to 1.
                    for (int i = 1; i <= Esf.NumPeriodos; i++)
                    {
                        for (int j = 1; j <= Esf.NumNiveles; j++)
                        {
                            for (int k = 1; k <= Esf.NumTiposSismo; k++)

                                Esf.FT[k, j, i]
                                    = (Single)((0.9d + 8.6d * Math.Pow(Esf.Periodos[i], 1.2d))
                                                 / (1d + 5d * Math.Pow(Esf.Periodos[i], 2.8d))
                                                 / ((1d + 25d * Math.Pow(Esf.Periodos[i], 1.5d))
                                                     / (1.0d + 35d * Math.Pow(Esf.Periodos[i], 2.94d)))
                                       );
                        }

                        // This assignment sits inside the period loop, so when Testr has length 1
                        // (no periods) Suelo stays 0.
                        Esf.Suelo = 3;
                    }
                    break;
            }

            //SACO LOS ERRORES

            for (int i = 1; i <= Esf.NumPeriodos; i++)
            {
                for (int j = 1; j <= Esf.NumNiveles; j++)
                {
                    for (int k = 1; k <= Esf.NumTiposSismo; k++)
                    {
                        // Clamps every factor to at least 1, so standard curves never de-amplify.
                        if (Esf.FT[k, j, i] < 1)
                        {
                            Esf.FT[k, j, i] = 1;
                        }
                    }
                }
            }

            // The returned table has PeriodoDeSitio 0; only Suelo and the factors are set here.
            return Esf;
        }
        #endregion
    }
}
