using System;
using System.Linq;
using rmathmc;
using Xunit;

public class KineticModelTests
{
    const int N = 61;
    const int Key1 = 14348904;

    // One curve of 61 points over 1500 s: baseline to 300 s, 1e-8 M up to 900 s, then
    // dissociation; measured y and c2 are 0. Parameters in the order of the model's setForLastCrv,
    // the first one free.
    static odeSolver Setup(int type, double[] p, int key1 = Key1)
    {
        var o = new odeSolver(key1, 1073741820, 21523356);
        o.setInitParam(p, p.Select(v => 1.0).ToArray(), p.Length, new[] { 0 }, new[] { false }, 1);
        o.addCrv();
        var x = Enumerable.Range(0, N).Select(i => 25.0 * i).ToArray();
        var c = x.Select(t => t >= 300 && t < 900 ? 1e-8 : 0.0).ToArray();
        o.addToLastCrv(x, new double[N], c, new double[N], N);
        switch (type)
        {
            case 5: o.setForLastCrv(0, 1, 2, 3, 4); break;
            case 6: o.setForLastCrv(0, 1, 2, 3, 4, 5); break;
            case 7: o.setForLastCrv(0, 1, 2, 3, 4, 5, 6, 7); break;
            case 10: case 18: o.setForLastCrvBivalOOMB(0, 1, 2, 3, 4, 5); break;
            case 11: o.setForLastCrvOT(0, 1, 2, 3, 4, 5, 6); break;
            case 20: o.setForLastCrvRevOT(0, 1, 2, 3, 4, 5, 6); break;
            default: o.setForLastCrv(0, 1, 2, 3); break;
        }
        o.setIntegrationProperties(type, 1e-9, 3, 1e-5);
        return o;
    }

    static double[] Solve(int type, double[] p, int key1 = Key1)
    {
        var o = Setup(type, p, key1);
        o.odeSolveOnce(new[] { p[0] });
        var y = new double[N];
        o.getCrvY(y, 0);
        return y;
    }

    // analytic one-to-one curve: ka, kd, Bmax, BI
    static double[] OneOne(double ka, double kd, double Bmax, double BI) => Solve(8, new[] { ka, kd, Bmax, BI });

    static double MaxDiff(double[] a, double[] b) => a.Zip(b, (u, v) => Math.Abs(u - v)).Max();

    // Each model meets the one-to-one curve (ka 1e5, kd 1e-3, Bmax 100, BI 2) in its limit and
    // leaves it when parameter awayIx takes the value away.
    [Theory]
    [InlineData(5, new[] { 1e5, 1e-3, 1e14, 100, 2 }, 2, 1e6)]                // DL, kt large
    [InlineData(6, new[] { 1e5, 1e-3, 100, 2, 1e9, 1 }, 5, 1e-12)]            // DP, vol large
    [InlineData(7, new[] { 1e5, 1e-3, 1e5, 1e-3, 1, 0, 100, 2 }, -1, 0)]      // CMP, s2 = 0, c2 = 0
    [InlineData(10, new[] { 1e5, 1e-3, 0, 1e-3, 100, 2 }, 2, 1e-3)]           // bivalent, ka2 = 0
    [InlineData(18, new[] { 1e5, 1e-3, 0, 1e-3, 100, 2 }, 2, 1e-2)]           // two-state, ka2 = 0
    public void ModelMeetsOneToOneInItsLimit(int type, double[] p, int awayIx, double away)
    {
        var oneOne = OneOne(1e5, 1e-3, 100, 2);
        Assert.True(oneOne.Max() > 30);
        Assert.True(MaxDiff(Solve(type, p), oneOne) < 1e-3);
        if (awayIx < 0)
            return;
        p[awayIx] = away;
        Assert.True(MaxDiff(Solve(type, p), oneOne) > 1);
    }

    // One-to-two, absolute (11) and with ratios ka1/ka2 = 5, Bmax1/Bmax2 = 1.5 (20): the sum of two
    // one-to-one curves; the reverse fit's derivative pass evaluates type 20 too.
    [Theory]
    [InlineData(11, new[] { 1e5, 1e-3, 2e4, 1e-4, 60, 40, 2 })]
    [InlineData(20, new[] { 1e5, 1e-3, 5, 1e-4, 60, 1.5, 2 })]
    public void OneToTwoIsSumOfTwoOneToOne(int type, double[] p)
    {
        var sum = OneOne(1e5, 1e-3, 60, 2).Zip(OneOne(2e4, 1e-4, 40, 0), (a, b) => a + b).ToArray();
        Assert.True(MaxDiff(Solve(type, p), sum) < 1e-3);

        var o = Setup(type, p);
        var derivative = new double[1];
        o.odeSolveDerivative(new[] { p[0] }, derivative, 0.001, 0);
        Assert.True(derivative[0] > 1000);
    }

    [Fact]
    public void WrongKeyLeavesCurvesUnsolved()
    {
        Assert.All(Solve(4, new[] { 1e5, 1e-3, 100, 2 }, Key1 + 1), y => Assert.Equal(0.0, y));
    }
}
