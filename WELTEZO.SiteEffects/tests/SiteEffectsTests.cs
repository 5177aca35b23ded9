/*
 * Tests a seismic site-response model: per-site amplification factors indexed by soil type,
 * acceleration level and period, and a grid that pairs one factor table per node with a Ts grid
 * file. The first two tests build factor tables directly and check interpolation, clamping,
 * copying and the standard soil curves. The grid tests write the tables node by node between
 * OpenCreate and Close, save the Ts grid beside them under the same base name, then reopen with
 * OpenRead and query by point. Each grid test uses its own temporary directory, deleted at the
 * end.
 */
using System;
using System.IO;
using Crisis.Geometry;
using WELTEZO.FileTypes;
using Xunit;

namespace WELTEZO.SiteEffects.Tests;

public class SiteEffectsTests
{
    /// <summary>
    /// Entry 0 is not a level: level 1 sits at 0.1 and level 2 at 0.3, and in Periodos period 1 is
    /// 0.5 and period 2 is 1.0.
    /// </summary>
    static readonly double[] Acel = { 0, 0.1, 0.3 };
    static readonly double[] Periodos = { 0, 0.5, 1.0 };

    // Factors set and read, interpolated between levels and clamped beyond them, per type and averaged.
    [Fact]
    public void TransferFunctionAmplitude()
    {
        var ft = new FTSitioSismo(2, Acel, Periodos);
        ft.SetFTValue(1, 1, 1, 2); ft.SetFTValue(1, 2, 1, 4);
        ft.SetFTValue(2, 1, 1, 6); ft.SetFTValue(2, 2, 1, 8);
        // 0.25 is three quarters of the way from 0.1 to 0.3, so 2 + 0.75 * (4 - 2) = 3.5.
        Assert.Equal(3.5, ft.GetAmplitude(1, 0.25, 1), 5);
        // With no type given, type 1 gives 3.5 and type 2 gives 6 + 0.75 * 2 = 7.5; their mean is
        // 5.5.
        Assert.Equal(5.5, ft.GetAmplitude(1, 0.25), 5);
        Assert.Equal(4.0, ft.GetAmplitude(1, 0.3, 1), 5);
        // Beyond the last level the value stays at the last level's factor rather than
        // extrapolating.
        Assert.Equal(4.0, ft.GetAmplitude(1, 0.9, 1), 5);
        Assert.Equal(6.0, ft.GetAmplitude(1, 0.05, 2), 5);
        Assert.Throws<IndexOutOfRangeException>(() => ft.SetFTValue(3, 1, 1, 0));

        var copia = new FTSitioSismo(1, 1, 1);
        // The copy takes ft's sizes and values even though it was built smaller, and it keeps 8
        // after ft is reset.
        copia.Iguala(ft);
        ft.HazUnitaria();
        Assert.Equal(8f, copia.GetFTValue(2, 2, 1));
        Assert.Equal(1f, ft.GetFTValue(2, 2, 1));
        ft.HazNula();
        Assert.Equal(0f, ft.GetFTValue(2, 2, 1));
    }

    // The standard soil curves, never below 1.
    [Fact]
    public void StandardSoilCurves()
    {
        double[] T = { 0, 0.1, 0.5 };
        var roca = FTSitioSismo.FTFuera(1, T);
        var blando = FTSitioSismo.FTFuera(2, T);
        var duro = FTSitioSismo.FTFuera(4, T);
        // Code 4 maps to soil type 3, and an unknown code such as 9 yields unit factors.
        Assert.Equal(1, roca.TipoDeSuelo);
        Assert.Equal(1f, roca.GetFTValue(1, 1, 2));
        Assert.Equal(2, blando.TipoDeSuelo);
        Assert.Equal(1f, blando.GetFTValue(1, 1, 1));
        Assert.Equal(1.36124, blando.GetFTValue(1, 1, 2), 4);
        Assert.Equal(3, duro.TipoDeSuelo);
        Assert.Equal(1.52763, duro.GetFTValue(1, 1, 2), 4);
        Assert.Equal(1f, FTSitioSismo.FTFuera(9, T).GetFTValue(1, 1, 2));
    }

    // A site-effects grid written node by node, read back and queried.
    [Fact]
    public void SiteEffectsGridFile()
    {
        string dir = Path.Combine(Path.GetTempPath(), "wse" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string b = Path.Combine(dir, "efectos");
        // Ts by node: (1,1) rock, then 0.8 and 1.2 on each row, 0.4 at (1,2). Factor = 10*site + level + period/10.
        var ts = new ModGRN(Enumeraciones.TipoVariable.TipoSingle, 3, 2, 0, 2, 0, 1, 1e20, -1e20);
        float[] valores = { 0, 0.8f, 1.2f, 0.4f, 0.8f, 1.2f };
        var malla = new MallaEfectosSitioSismo();
        malla.OpenCreate(b, 1, Acel, Periodos);
        for (int s = 1; s <= 6; s++)
        {
            // Sites run along x first: column (s-1)%3+1, row (s-1)/3+1, so site 5 is node (2,2).
            ts.SetZValue((s - 1) % 3 + 1, (s - 1) / 3 + 1, valores[s - 1]);
            var ft = new FTSitioSismo(1, Acel, Periodos);
            for (int n = 1; n <= 2; n++)
                for (int p = 1; p <= 2; p++)
                    ft.SetFTValue(1, n, p, 10 * s + n + p / 10.0);
            malla.AddEfectosPunto(ft);
        }
        ts.WriteGRNToFile(b + ".grd");
        malla.Close();

        // A base name with no files returns a two-item list; a valid one returns an empty list.
        Assert.Equal(2, malla.OpenRead(Path.Combine(dir, "otro")).Count);
        Assert.Empty(malla.OpenRead(b));
        Assert.Equal(2, malla.NumNiveles);
        // The indexer returns the stored period, here Periodos[2].
        Assert.Equal(1.0, malla[2]);
        var P = new PointType(1.25, 0.5, 0);
        // Ts is interpolated bilinearly: both rows give 0.8 + 0.25 * 0.4 = 0.9 at x = 1.25.
        Assert.Equal(0.9, malla.GetTs(P), 5);
        Assert.Equal(0.0, malla.GetTs(new PointType(5, 5, 0)));
        Assert.True(malla.ContainsSite(P));
        Assert.False(malla.ContainsSite(new PointType(2.5, 0, 0)));

        // P's nearest node is (2,2), site 5.
        var efectos = malla.GetSiteEffects(P, new double[] { 0, 0.75 });
        Assert.Equal(2, efectos.TipoDeSuelo);
        Assert.Equal(51.15, efectos.GetFTValue(1, 1, 1), 4);
        Assert.Equal(52.15, efectos.GetFTValue(1, 2, 1), 4);
        var rocoso = malla.GetSiteEffects(new PointType(0, 0, 0), new double[] { 0, 0.75 });
        // A node with Ts 0 returns unit factors instead of its stored ones.
        Assert.Equal(1f, rocoso.GetFTValue(1, 2, 1));

        // Index 0 holds 0, followed by the level-2 factors for each period.
        Assert.Equal(new[] { 0, 52.1, 52.2 }, malla.GetSpectrum(P, 1, 2), new Tol());
        Assert.Equal(new[] { 0, 1.0, 1.0 }, malla.GetSpectrum(new PointType(0.2, 0.2, 0), 1, 2));
        // No interpolation here: 0.2 takes level 2 at 0.3 and 0.75 takes period 2 at 1.0, giving
        // 52.2.
        Assert.Equal(52.2, malla.GetAmplification(P, 1, 0.2, 0.75), 4);
        Assert.Equal(1f, malla.GetAmplification(new PointType(0.2, 0.2, 0), 1, 0.2, 0.75));

        var g = malla.GetGrid(1, 1, 0.75);
        Assert.Equal(51.2, Convert.ToDouble(g.GetZ(2, 2)), 4);
        // The grid holds raw stored factors, so the rock node still contributes 11.2 as the
        // minimum.
        Assert.Equal(61.2, g.Zhi, 4);
        Assert.Equal(11.2, g.Zlo, 4);
        malla.Close();
        Directory.Delete(dir, true);
    }

    // A 4x3 grid, 2 types, 2 levels, 3 periods, Ts stored as Double and read by a new object.
    // Type 1 factor = 1000*site + 10*level + period index; type 2 is a flat 3.
    [Fact]
    public void SiteEffectsGridEndsAndNearestNode()
    {
        string dir = Path.Combine(Path.GetTempPath(), "wse" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string b = Path.Combine(dir, "efectos");
        double[] acel = { 0, 0.1, 0.3 }, per = { 0, 0.2, 0.5, 1.0 };
        var ts = new ModGRN(Enumeraciones.TipoVariable.TipoDouble, 4, 3, 0, 3, 0, 2, 0.8, 0.8);
        var malla = new MallaEfectosSitioSismo();
        malla.OpenCreate(b, 2, acel, per);
        for (int s = 1; s <= 12; s++)
        {
            // Node (3,2), with column 4 and row 3, is site 12.
            ts.SetZValue((s - 1) % 4 + 1, (s - 1) / 4 + 1, 0.8);
            var ft = new FTSitioSismo(2, acel, per);
            for (int n = 1; n <= 2; n++)
                for (int p = 1; p <= 3; p++)
                {
                    ft.SetFTValue(1, n, p, 1000 * s + 10 * n + p);
                    ft.SetFTValue(2, n, p, 3);
                }
            malla.AddEfectosPunto(ft);
        }
        ts.WriteGRNToFile(b + ".grd");
        malla.Close();

        var leida = new MallaEfectosSitioSismo();
        Assert.Empty(leida.OpenRead(b));
        var nodo43 = new PointType(3, 2, 0);
        Assert.Equal(0.8, leida.GetTs(nodo43), 6);
        Assert.Equal(12011f, leida.GetFTValue(nodo43, 1, 1, 1));
        double[] espectro = leida.GetSpectrum(nodo43, 1, 2);
        Assert.Equal(new[] { 0, 12021.0, 12022.0, 12023.0 }, espectro);
        for (int p = 1; p <= 3; p++)
            Assert.Equal(leida.GetFTValue(nodo43, 1, 2, p), espectro[p]);
        // Values above the last level and last period take the last stored entries.
        Assert.Equal(12023f, leida.GetAmplification(nodo43, 1, 0.5, 2.0));
        Assert.Equal(12021f, leida.GetAmplification(nodo43, 1, 0.3, 0.1));
        var efectos = leida.GetSiteEffects(nodo43, new double[] { 0, 0.05, 1.0, 2.0 });
        Assert.Equal(3f, efectos.GetFTValue(2, 1, 1));
        // Below the first period the value is extrapolated: the slope from 12011 at 0.2 to 12012
        // at 0.5 gives 12010.5 at 0.05.
        Assert.Equal(12010.5, efectos.GetFTValue(1, 1, 1), 3);
        Assert.Equal(12013f, efectos.GetFTValue(1, 1, 2));
        // Extrapolating from 12022 at 0.5 and 12023 at 1.0 gives 12025 at 2.0.
        Assert.Equal(12025f, efectos.GetFTValue(1, 2, 3));
        leida.Close();
        Directory.Delete(dir, true);
    }

    /// <summary>
    /// The hash is always 0, so every pair falls through to Equals, which allows a difference of up
    /// to 1e-4.
    /// </summary>
    class Tol : System.Collections.Generic.IEqualityComparer<double>
    {
        public bool Equals(double a, double b) => Math.Abs(a - b) < 1e-4;
        public int GetHashCode(double a) => 0;
    }
}
