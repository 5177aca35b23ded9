/*
 * Stores seismic site-effect values for each grid node in a binary .ft file and reads them back by
 * node, alongside a .grd grid of fundamental site periods that is loaded into PeriodoFundamental.
 * Writing runs OpenCreate, which writes the header of counts, acceleration levels and periods,
 * then one AddEfectosPunto call per node in the order GetPosicionEnBytes expects, then Close.
 * Reading runs OpenRead, then any lookup method, then Close. Each lookup seeks the one shared
 * FileStream to the byte offset of a node, type, level and period and reads 4-byte values. Level
 * and period arrays are 1-based, with slot 0 unused.
 */
using System;
using System.Runtime.CompilerServices;
using System.Collections;
using System.IO;
using System.Drawing;
using Crisis.Geometry;
using WELTEZO.FileTypes;

namespace WELTEZO.SiteEffects
{
    [CLSCompliant(true)]
    public class MallaEfectosSitioSismo
    {
        /// <summary>
        /// Grid of fundamental site periods. Its Nx fixes the node numbering in the .ft file, and a
        /// period of zero or less is treated as no site effect, so unit values are returned.
        /// </summary>
        public ModGRN PeriodoFundamental;

        private string mvarArchivoBase;
        /// <summary>
        /// One stream, opened for writing by OpenCreate or for reading by OpenRead, and held open
        /// until Close. Every read seeks it, so its position is state shared between calls.
        /// </summary>
        private FileStream mvarFs;
        private int mvarNumTiposSismo;
        /// <summary>
        /// Acceleration levels, 1-based, with slot 0 unused so NumNiveles equals the upper bound.
        /// GetIndiceNivel assumes they are in ascending order.
        /// </summary>
        private double[] mvarNivelAcel;
        private double[] mvarPeriodos;

        public MallaEfectosSitioSismo() : base()
        {
            PeriodoFundamental = new ModGRN(Enumeraciones.TipoVariable.TipoSingle);
        }

        /// <summary>
        /// Creates ArchivoBase.ft, replacing any existing file, and leaves the stream open for
        /// AddEfectosPunto. newAcel and newPeriodos are 1-based, so UBound gives the count and
        /// element 0 is neither copied nor written. For example, arrays of length 4 and 11 give 3
        /// levels and 10 periods. The .grd grid is neither written nor loaded here.
        /// </summary>
        public void OpenCreate(string newArchivoBase, int newTipos, double[] newAcel, double[] newPeriodos)
        {
            mvarArchivoBase = newArchivoBase;
            mvarFs = new FileStream(newArchivoBase + ".ft", FileMode.Create, FileAccess.Write);
            mvarNumTiposSismo = newTipos;

            BinaryWriter bw;
            int NNiveles;
            int NPeriodos;
            int i;
            int j;

            NNiveles = Microsoft.VisualBasic.Information.UBound(newAcel, 1);
            NPeriodos = Microsoft.VisualBasic.Information.UBound(newPeriodos, 1);

            bw = new BinaryWriter(mvarFs);

            bw.Write(mvarNumTiposSismo);
            bw.Write(NNiveles);
            bw.Write(NPeriodos);

            mvarNivelAcel = new double[NNiveles + 1];
            mvarPeriodos = new double[NPeriodos + 1];

            for (i = 1; i <= NNiveles; i++)
            {
                mvarNivelAcel[i] = newAcel[i];

                bw.Write(newAcel[i]);
            }

            for (j = 1; j <= NPeriodos; j++)
            {
                mvarPeriodos[j] = newPeriodos[j];

                bw.Write(newPeriodos[j]);
            }
        }

        /// <summary>
        /// Returns one message for each missing file. A nonempty list means nothing was opened or
        /// loaded. An empty list means the grid is loaded and the .ft header has been read, with
        /// the stream left open for later seeks.
        /// </summary>
        public ArrayList OpenRead(string ArchivoBase)
        {
            BinaryReader mvarBr;
            ArrayList Errores = new ArrayList();
            if (!File.Exists(ArchivoBase + ".grd"))
                Errores.Add("No existe el archivo " + ArchivoBase + ".grd");

            if (!File.Exists(ArchivoBase + ".ft"))
                Errores.Add("No existe el archivo " + ArchivoBase + ".ft");

            if (Errores.Count > 0)
                return Errores;

            PeriodoFundamental.Clear();
            PeriodoFundamental.ReadGRNFromFile(ArchivoBase + ".grd");

            mvarArchivoBase = ArchivoBase;

            mvarFs = new FileStream(ArchivoBase + ".ft", FileMode.Open, FileAccess.Read);

            mvarBr = new BinaryReader(mvarFs);

            // Header fields must be read in the order OpenCreate wrote them: type count, level
            // count, period count, then the level values and the period values.
            mvarNumTiposSismo = mvarBr.ReadInt32();

            int NumNiveles;
            int NumPeriodos;
            int i;
            int j;

            NumNiveles = mvarBr.ReadInt32();
            NumPeriodos = mvarBr.ReadInt32();

            mvarNivelAcel = new double[NumNiveles + 1];

            for (i = 1; i <= NumNiveles; i++)
                mvarNivelAcel[i] = mvarBr.ReadDouble();

            mvarPeriodos = new double[NumPeriodos + 1];

            for (j = 1; j <= NumPeriodos; j++)
                mvarPeriodos[j] = mvarBr.ReadDouble();

            return Errores;
        }

        /// <summary>
        /// Needs a prior OpenCreate or OpenRead, because it closes mvarFs. Resetting the arrays to
        /// length 1 makes NumNiveles and NumPeriodos return 0.
        /// </summary>
        public void Close()
        {
            PeriodoFundamental.Clear();

            mvarArchivoBase = "";

            mvarFs.Close();

            mvarNumTiposSismo = 0;
            mvarNivelAcel = new double[1];
            mvarPeriodos = new double[1];
        }

        /// <summary>
        /// Appends one node's block after whatever was written last, in type, level, period order,
        /// with the period varying fastest. Nodes must be added in the order GetPosicionEnBytes
        /// numbers them: (1,1), (2,1) through (Nx,1), then (1,2), and so on. Readers take each
        /// value as 4 bytes.
        /// </summary>
        public void AddEfectosPunto(FTSitioSismo Es)
        {
            BinaryWriter bw;

            bw = new BinaryWriter(mvarFs);

            for (int Tipo = 1; Tipo <= mvarNumTiposSismo; Tipo++)
            {
                for (int Nivel = 1; Nivel <= NumNiveles; Nivel++)
                {
                    for (int Periodo = 1; Periodo <= NumPeriodos; Periodo++)
                    {
                        bw.Write(Es.GetFTValue(Tipo, Nivel, Periodo));
                    }
                }
            }

        }
        #region properties

        public int HeaderLengthInBytes
        {
            get
            {
                // Three Int32 counts, then every level and period as a double. For example, 3
                // levels and 10 periods give 12 + 13 * 8 = 116 bytes, so node data starts at
                // stream offset 116.
                return 3 * 4 + (NumPeriodos + NumNiveles) * 8;
            }
        }

        public int NumPeriodos
        {
            get
            {
                // UBound of a 1-based array is its element count; before any open the array is
                // null and 0 is returned.
                if (mvarPeriodos == null)
                    return 0;
                else
                    return Microsoft.VisualBasic.Information.UBound(mvarPeriodos, 1);
            }
        }

        public int NumNiveles
        {
            get
            {
                if (mvarNivelAcel == null)
                    return 0;
                else
                    return Microsoft.VisualBasic.Information.UBound(mvarNivelAcel, 1);
            }
        }

        public int NumTipos
        {
            get
            {
                return mvarNumTiposSismo;
            }
        }

        [IndexerName("Periodo")]
        public double this[int index]
        {
            get
            {
                // Periods are 1-based, so index 0 throws, as does any index past NumPeriodos.
                if (index > 0 && index <= NumPeriodos)
                {
                    return mvarPeriodos[index];
                }
                else
                {
                    throw new IndexOutOfRangeException("El periodo solicitado no existe");
                }
            }
        }

        public string ArchivoBase
        {
            get
            {
                return mvarArchivoBase;
            }
        }

        public GridHeader MyGridHeader
        {
            get
            {
                return PeriodoFundamental.MyGridHeader;
            }
        }

        #endregion

        #region publicmethods

        public double GetTs(PointType P)
        {
            // Points outside the grid return 0, which GetSiteEffects treats as no site effect.
            if (!PeriodoFundamental.InsideGrid(P))
                return 0;

            return PeriodoFundamental.GetZValue(P, TipoInterpolacion.BiCuadratic);
        }

        public FTSitioSismo GetSiteEffects(PointType P, double[] PeriodosDeseados)
        {
            FTSitioSismo objFT;
            Single[, ,] mvarEfectos;

            // PeriodosDeseados is 1-based like the stored periods, so its upper bound is the
            // number of requested periods.
            int NumPeriodosDeseados = Microsoft.VisualBasic.Information.UBound(PeriodosDeseados, 1);

            mvarEfectos = new Single[mvarNumTiposSismo + 1, NumNiveles + 1, NumPeriodos + 1];
            objFT = new FTSitioSismo(this.mvarNumTiposSismo, mvarNivelAcel, PeriodosDeseados);

            //Primero sacamos el periodo del sitio
            objFT.PeriodoDeSitio = this.GetTs(P);

            // A non-positive period, which includes every point outside the grid, gives a unit
            // transfer function and soil type 1.
            if (objFT.PeriodoDeSitio <= 0)
            {
                objFT.HazUnitaria();
                objFT.TipoDeSuelo = 1;
            }
            else
            {
                BinaryReader br;
                long Sitio1;
                Point Indices;
                int iNivel;
                int iTipo;
                int iPeriodo;
                double Periodo0;
                double Periodo1;
                double Y0;
                double Y1;
                double mvarTs;
                int iDeseado;

                mvarTs = objFT.PeriodoDeSitio;

                // Soil type follows the site period: Ts up to 0.5 gives 1, Ts of 1 or more gives
                // 3, and anything between gives 2, so Ts = 0.7 gives 2.
                if (mvarTs <= 0.5)
                    objFT.TipoDeSuelo = 1;
                else
                {
                    if (mvarTs >= 1)
                        objFT.TipoDeSuelo = 3;
                    else
                        objFT.TipoDeSuelo = 2;
                }


                // Values come from the nearest node, whereas Ts above was interpolated.
                Indices = PeriodoFundamental.SacaIndices(P, TipoInterpolacion.Closest);

                // This is the offset of the node's first value. The block is stored in the same
                // type, level, period order, so the loops below read it in sequence without
                // further seeks. The position is 1-based, hence the -1.
                Sitio1 = GetPosicionEnBytes(Indices.X, Indices.Y, 1, 1, 1);

                mvarFs.Position = Sitio1 - 1;

                br = new BinaryReader(mvarFs);

                for (iTipo = 1; iTipo <= mvarNumTiposSismo; iTipo++)
                {
                    for (iNivel = 1; iNivel <= NumNiveles; iNivel++)
                    {
                        for (iPeriodo = 1; iPeriodo <= NumPeriodos; iPeriodo++)
                        {
                            mvarEfectos[iTipo, iNivel, iPeriodo] = br.ReadSingle();
                        }
                    }
                }

                for (iTipo = 1; iTipo <= mvarNumTiposSismo; iTipo++)
                {
                    for (iNivel = 1; iNivel <= NumNiveles; iNivel++)
                    {
                        for (iDeseado = 1; iDeseado <= NumPeriodosDeseados; iDeseado++)
                        {
                            // The returned index is at least 2, so the pair iPeriodo - 1, iPeriodo
                            // never reaches slot 0.
                            iPeriodo = Math.Max(GetIndicePeriodo(PeriodosDeseados[iDeseado]), 2);
                            // Linear interpolation between stored periods k-1 and k. With periods
                            // {0.1, 0.5, 1.0}, values {1.2, 2.0, 1.6} and T = 0.3, k = 2 and the
                            // result is 1.2 + 0.8 / 0.4 * 0.2 = 1.6. A period outside the stored
                            // range is extrapolated from the first or last pair, so at least two
                            // stored periods are needed.
                            Periodo0 = mvarPeriodos[iPeriodo - 1];
                            Y0 = mvarEfectos[iTipo, iNivel, iPeriodo - 1];
                            Periodo1 = mvarPeriodos[iPeriodo];
                            Y1 = mvarEfectos[iTipo, iNivel, iPeriodo];
                            objFT.SetFTValue(iTipo, iNivel, iDeseado, Y0 + (Y1 - Y0) / (Periodo1 - Periodo0) * (PeriodosDeseados[iDeseado] - Periodo0));
                        }
                    }
                }
            }

            return objFT;
        }


        public Single GetFT(int Ix, int Jy, int iTipo, int iNivel, int iPeriodo)
        {
            // A non-positive fundamental period at the node means no site effect, so 1 is returned
            // without reading the file.
            if (Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(PeriodoFundamental.GetZ(Ix, Jy)) <= 0)
                return 1;

            return LeeMallaFTSinRevisar(Ix, Jy, iTipo, iNivel, iPeriodo);
        }

        /// <summary>
        /// Seeks and reads one value without checking the node's period, so it returns the raw
        /// stored value even where GetFT would give 1. Each call moves the shared stream position.
        /// </summary>
        Single LeeMallaFTSinRevisar(int Ix, int Jy, int iTipo, int iNivel, int iPeriodo)
        {
            long mvarPosicionEnBytes;
            BinaryReader br;

            mvarPosicionEnBytes = GetPosicionEnBytes(Ix, Jy, iTipo, iNivel, iPeriodo);

            br = new BinaryReader(mvarFs);

            mvarFs.Position = mvarPosicionEnBytes - 1;

            return br.ReadSingle();
        }

        public Single GetFTValue(PointType Site, int iTipo, int iNivel, int iPeriodo)
        {
            Point Indices;

            Indices = PeriodoFundamental.SacaIndices(Site, TipoInterpolacion.Closest);

            return GetFT(Indices.X, Indices.Y, iTipo, iNivel, iPeriodo);
        }

        /// <summary>
        /// Returns the stored spectrum at the nearest node, 1-based over the stored periods, with
        /// no interpolation in period. Every entry is 1 where the node's fundamental period is
        /// non-positive.
        /// </summary>
        public double[] GetSpectrum(PointType Site, int iTipo, int iNivel)
        {
            Point Indices;
            int iPeriodo;

            double[] mvarSpectrum = new double[NumPeriodos + 1];

            Indices = PeriodoFundamental.SacaIndices(Site, TipoInterpolacion.Closest);

            if (Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(PeriodoFundamental.GetZ(Indices.X, Indices.Y)) <= 0)
            {
                for (iPeriodo = 1; iPeriodo <= NumPeriodos; iPeriodo++)
                    mvarSpectrum[iPeriodo] = 1;
            }
            else
            {
                for (iPeriodo = 1; iPeriodo <= NumPeriodos; iPeriodo++)
                    mvarSpectrum[iPeriodo] = LeeMallaFTSinRevisar(Indices.X, Indices.Y, iTipo, iNivel, iPeriodo);
            }

            return mvarSpectrum;
        }

        /// <summary>
        /// Builds a grid with the dimensions and extent of PeriodoFundamental, holding the raw
        /// stored value at each node for one type and level. Periodo is not interpolated but
        /// snapped to the upper bracketing stored period: with periods {0.1, 0.5, 1.0}, a request
        /// for 0.3 takes the 0.5 values. Nodes with a non-positive fundamental period keep their
        /// stored value rather than 1.
        /// </summary>
        public ModGRN GetGrid(int iTipo, int iNivel, double Periodo)
        {
            ModGRN mvarGh;
            int iNx;
            int iNy;
            int iPeriodo;
            double mvarValorFT;
            // Sentinels that the first value read replaces in both; the final minimum and maximum
            // become the grid's Z range.
            double Minimo = 1E+20;
            double Maximo = -1E+20;

            mvarGh = new ModGRN(Enumeraciones.TipoVariable.TipoSingle, PeriodoFundamental.Nx, PeriodoFundamental.Ny, PeriodoFundamental.Xlo, PeriodoFundamental.Xhi, PeriodoFundamental.Ylo, PeriodoFundamental.Yhi, 0d, 0d);

            iPeriodo = GetIndicePeriodo(Periodo);

            for (iNx = 1; iNx <= mvarGh.Nx; iNx++)
            {
                for (iNy = 1; iNy <= mvarGh.Ny; iNy++)
                {
                    mvarValorFT = LeeMallaFTSinRevisar(iNx, iNy, iTipo, iNivel, iPeriodo);
                    mvarGh.SetZValue(iNx, iNy, mvarValorFT);
                    Minimo = Math.Min(Minimo, mvarValorFT);
                    Maximo = Math.Max(Maximo, mvarValorFT);
                }
            }

            mvarGh.SetZhi(Maximo);
            mvarGh.SetZlo(Minimo);

            return mvarGh;
        }

        /// <summary>
        /// Snaps Amax and Periodo to their upper bracketing indices instead of interpolating, then
        /// reads the nearest node. Zero or negative results are returned as 1.
        /// </summary>
        public Single GetAmplification(PointType Site, int iTipo, double Amax, double Periodo)
        {
            Single mvarFT;
            int Nivel;
            int Periodo1;

            Periodo1 = GetIndicePeriodo(Periodo);
            Nivel = GetIndiceNivel(Amax);

            mvarFT = GetFTValue(Site, iTipo, Nivel, Periodo1);

            if (mvarFT > 0)
                return mvarFT;
            else
                return 1;
        }

        public Boolean ContainsSite(PointType Site)
        {
            return PeriodoFundamental.MyGridHeader.InsideGrid(Site);
        }
        #endregion

        #region privatemethods

        /// <summary>
        /// Returns the upper bracketing index. An Amax at or above the last level returns NumNiveles,
        /// and one at or below the first level returns 1.
        /// </summary>
        int GetIndiceNivel(double Amax)
        {
            int iNivel;

            // Example with levels {0.1, 0.2, 0.4}: Amax 0.05 gives 1, 0.3 gives 3 from the loop,
            // and 0.5 gives 3.
            if (Amax <= mvarNivelAcel[1])
            {
                return 1;
            }
            else
            {
                if (Amax >= mvarNivelAcel[NumNiveles])
                {
                    return NumNiveles;
                }
                else
                {
                    for (iNivel = 2; iNivel <= NumNiveles; iNivel++)
                    {
                        if (mvarNivelAcel[iNivel] >= Amax)
                        {
                            return iNivel;
                        }
                    }
                }
            }

            throw new IndexOutOfRangeException();
        }

        /// <summary>
        /// Same bracketing rule as GetIndiceNivel. Example: periods {0.1, 0.5, 1.0} with T = 0.3
        /// give 2, and T = 2 gives 3.
        /// </summary>
        int GetIndicePeriodo(double T)
        {
            int iPeriodo;
            if (T <= mvarPeriodos[1])
            {
                return 1;
            }
            else
            {
                if (T >= mvarPeriodos[NumPeriodos])
                {
                    return NumPeriodos;
                }
                else
                {
                    for (iPeriodo = 2; iPeriodo <= NumPeriodos; iPeriodo++)
                    {
                        if (mvarPeriodos[iPeriodo] >= T)
                        {
                            return iPeriodo;
                        }
                    }
                }
            }

            throw new IndexOutOfRangeException();
        }



        /// <summary>
        /// Returns a 1-based byte position, so callers subtract 1 before seeking. Example with Nx =
        /// 10, 2 types, 3 levels and 4 periods, at node (2,1), type 1, level 2, period 3: 1 site of
        /// 24 values, plus 0, plus 4, plus 2 makes 30 values. Times 4 gives 120, plus a header of
        /// 12 + 7 * 8 = 68, plus 1 gives 189.
        /// </summary>
        long GetPosicionEnBytes(int Ix, int Jy, int iTipo, int iNivel, int iPeriodo)
        {
            long mvarByte;
            long NumValores1Sitio;
            int Sitio;

            NumValores1Sitio = NumTipos * NumNiveles * NumPeriodos;

            // Nodes are numbered row by row with x varying fastest, which is the order
            // AddEfectosPunto must be called in.
            Sitio = (Jy - 1) * PeriodoFundamental.Nx + (Ix - 1);

            mvarByte = Sitio * NumValores1Sitio;

            mvarByte += (iTipo - 1) * NumNiveles * NumPeriodos;

            mvarByte += (iNivel - 1) * NumPeriodos;

            mvarByte += iPeriodo - 1;

            // Each stored value takes 4 bytes, matching the ReadSingle calls.
            mvarByte *= 4;

            mvarByte += HeaderLengthInBytes + 1;

            return mvarByte;
        }
        #endregion
    }
}
