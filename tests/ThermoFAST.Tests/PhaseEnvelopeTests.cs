/*
 * Runs the phase envelope calculator and the hydrate equilibrium curve calculator. The constructor
 * sets MPa and kelvin, so bare numbers in the tests are in those units. Run stores the envelope
 * type, runs with an optional cancellation token and progress callback, then calls
 * UpdateOutputData before the bubble, dew, critical and boundary tables are read. The tests cover
 * a vapour-liquid envelope, a carbon dioxide solid boundary, a methane-water multiphase map with
 * progress and cancellation, a methane hydrate curve, and refused inputs that leave no output.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using ThermoFAST.Message;
using ThermoFAST.PhaseEnvelope;
using ThermoFAST.Physical;
using Xunit;

namespace ThermoFAST.Tests
{
    /// <summary>
    /// The phase envelope and hydrate equilibrium curve calculators as their windows drive them:
    /// options set in the user's units, Run on the token and progress, then UpdateOutputData and
    /// the tables.
    /// </summary>
    [Collection("UserData")]
    public class PhaseEnvelopeTests : UserDataTest
    {
        /// <summary>
        /// Taken from the controller after the units are set, once for each test instance.
        /// </summary>
        private readonly Calculator envelope;

        public PhaseEnvelopeTests()
        {
            controller.UserUnits.PressureUnit = Unit.Megapascals;
            controller.UserUnits.TemperatureUnit = Unit.Kelvin;
            envelope = controller.PhaseEnvelopeCalculator;
        }

        private void Run(EnvelopeType type, CancellationToken token = default, Action<Progress> progress = null)
        {
            // The envelope type is held as an int, so the enum is cast.
            envelope.EnvelopeType = (int)type;
            envelope.Run(token, progress);
            envelope.UpdateOutputData();
        }

        [Fact]
        public void VapourLiquidEnvelopeOfANaturalGas_BubbleAndDewCurvesMeetAtTheCriticalPoint()
        {
            Compose(("Methane", 0.85), ("Ethane", 0.07), ("Propane", 0.04), ("n-Butane", 0.02), ("Nitrogen", 0.02));
            Run(EnvelopeType.VapourLiquid);

            // The failure text joins every controller message, so a failed run shows why.
            Assert.True(envelope.OutputValid, string.Join("; ", controller.Messages.Select(m => m.Body)));
            var bubble = envelope.BubblePointCurveData.Items;
            var dew = envelope.DewPointCurveData.Items;
            // Single returns the only critical point and fails if there are none or several.
            var critical = Assert.Single(envelope.CriticalPointData.Items);
            Assert.True(bubble.Count > 10 && dew.Count > 10);
            // Kay's rule: Σ zᵢ Pcᵢ of the five components.
            Assert.Equal(4.564, critical.Pressure, 2);
            Assert.InRange(critical.Temperature, 190, 230);
            // Apart at low pressure, the curves close in on each other at the critical point.
            Assert.True(dew[0].Temperature - bubble[0].Temperature > 50);
            // The last point of each curve is skipped. The second-to-last points must lie within 5
            // K of each other and of the critical temperature, at 95 to 100 % of the critical
            // pressure.
            var nearBubble = bubble[bubble.Count - 2];
            var nearDew = dew[dew.Count - 2];
            Assert.InRange(Math.Abs(nearDew.Temperature - nearBubble.Temperature), 0, 5);
            Assert.InRange(Math.Abs(nearBubble.Temperature - critical.Temperature), 0, 5);
            Assert.InRange(nearBubble.Pressure, 0.95 * critical.Pressure, critical.Pressure);
            // A retrograde dew curve: its highest temperature lies above the critical point.
            Assert.True(dew.Max(row => row.Temperature) > critical.Temperature + 2);
            // The printed table starts with a tab-separated header in the units set in the
            // constructor.
            Assert.StartsWith("T / K\tp / MPa", envelope.BubblePointCurveData.ToString());
        }

        [Fact]
        public void SolidFluidEnvelopeOfMethaneWithCarbonDioxide_GivesTheCarbonDioxideSolidBoundary()
        {
            Compose(("Methane", 0.9), ("Carbon Dioxide", 0.1));
            // Carbon dioxide is allowed to form a solid before the run, and the pressure range is
            // given in MPa.
            controller.UserMixture.Items.Single(c => c.Name == "Carbon Dioxide").CanFormSolid = true;
            envelope.MinimumPressure = 0.01;
            envelope.MaximumPressure = 10;
            Run(EnvelopeType.SolidFluid);

            Assert.True(envelope.OutputValid, string.Join("; ", controller.Messages.Select(m => m.Body)));
            // The solid boundary is spread over the bubble and dew tables, so the two are joined,
            // and no critical point is given.
            var boundary = envelope.BubblePointCurveData.Items.Concat(envelope.DewPointCurveData.Items).ToList();
            Assert.True(boundary.Count > 10);
            Assert.All(boundary, row => Assert.Equal("Carbon Dioxide", row.Solid));
            // Dilute carbon dioxide freezes out below its melting point.
            Assert.All(boundary, row => Assert.InRange(row.Temperature, 100, 216.6));
            Assert.Empty(envelope.CriticalPointData.Items);
        }

        [Fact]
        public void FullMultiphaseMap_GivesLabelledBoundariesWithProgress_AndStopsWhenCancelled()
        {
            Compose(("Methane", 0.5), ("Water", 0.5));
            envelope.MinimumTemperature = 250;
            envelope.MaximumTemperature = 320;
            envelope.MinimumPressure = 0.5;
            envelope.MaximumPressure = 20;
            // Six sampling points per axis and at most five points per boundary keep the map
            // small. Every progress report is collected in the list.
            envelope.SamplingPoints = 6;
            envelope.MaximumPoints = 5;
            var reports = new List<Progress>();
            Run(EnvelopeType.FullMultiphase, default, reports.Add);

            Assert.True(envelope.OutputValid, string.Join("; ", controller.Messages.Select(m => m.Body)));
            Assert.False(envelope.WasCancelled);
            var boundaries = envelope.Boundaries.ToList();
            Assert.NotEmpty(boundaries);
            Assert.All(boundaries, b => Assert.InRange(b.Points.Count, 1, 5));
            // Boundaries are numbered 1, 2, … in order. The flat point table holds as many points
            // as all the boundaries together.
            Assert.Equal(Enumerable.Range(1, boundaries.Count), boundaries.Select(b => b.Index));
            // Methane hydrate forms from the water: a hydrate state borders a fluid state.
            Assert.Contains(boundaries, b => b.Type.Split('-').Count(state => state.StartsWith("HS1")) == 1);
            Assert.All(boundaries, b => Assert.Equal(2, b.Type.Split('-').Length));
            Assert.Equal(boundaries.Sum(b => b.Points.Count), envelope.BoundaryPoints.Count);
            // The first report is PhaseStarted, and a PhaseImproving report must reach 6 of 6.
            Assert.Equal(ProgressEvent.PhaseStarted, reports[0].Event);
            Assert.Contains(reports, r => r.Event == ProgressEvent.PhaseImproving && r.Current == 6 && r.Total == 6);

            // Cancelled after the first grid row reported, the map stops with no output.
            var cancellation = new CancellationTokenSource();
            // The same envelope is reused, so the empty Boundaries and BoundaryPoints also show
            // that the earlier map's output was cleared by the cancelled run.
            Run(EnvelopeType.FullMultiphase, cancellation.Token, _ => cancellation.Cancel());
            Assert.True(envelope.WasCancelled);
            Assert.False(envelope.OutputValid);
            Assert.Empty(envelope.Boundaries);
            Assert.Empty(envelope.BoundaryPoints);
        }

        [Fact]
        public void HydrateCurveOfMethaneAndWater_RisesWithPressure()
        {
            Compose(("Methane", 0.5), ("Water", 0.5));
            var curve = controller.HydrateEquilibriumCurveCalculator;
            Assert.True(curve.IsValid);
            curve.MinPressure = 1;
            curve.MaxPressure = 20;
            curve.MinPoints = 10;
            var reports = new List<CalculationProgress>();
            // ClearOutputs runs before Run, and UpdateOutputData runs after it, before the table
            // is read.
            curve.ClearOutputs();
            curve.Run(CancellationToken.None, reports.Add);
            curve.UpdateOutputData();

            Assert.True(curve.OutputValid, string.Join("; ", controller.Messages.Select(m => m.Body)));
            var points = curve.HydrateEquilibriumCurveDataTable.Items;
            // Ten points from 1 to 20 MPa must include both ends, and temperature must rise at
            // each step. The last progress report counts all ten.
            Assert.Equal(10, points.Count);
            Assert.Equal(1, points[0].Pressure, 9);
            Assert.Equal(20, points[9].Pressure, 9);
            for (int i = 1; i < points.Count; i++) Assert.True(points[i].Temperature > points[i - 1].Temperature);
            // Methane hydrate: about 285 K at 10 MPa.
            Assert.InRange(points[9].Temperature, 285, 300);
            Assert.Equal(10, reports.Last().Current);
        }

        [Fact]
        public void BadInputsAreRefusedWithAMessageAndNoOutput()
        {
            Compose(("Methane", 0.5), ("Water", 0.5));
            // Refusal shows as OutputValid false plus one message, not as an exception from Run.
            envelope.MinimumPressure = 30;
            Run(EnvelopeType.VapourLiquid);
            Assert.False(envelope.OutputValid);
            Assert.IsType<InvalidPhysicalQuantity>(Assert.Single(controller.Messages));

            controller.Messages.Clear();
            envelope.MinimumPressure = 0.5;
            // One sampling point is refused. The message must match exactly the text
            // CurveLimits.PointCountError builds for the limits 2 and 129.
            envelope.SamplingPoints = 1;
            Run(EnvelopeType.FullMultiphase);
            Assert.False(envelope.OutputValid);
            Assert.Equal(CurveLimits.PointCountError(2, "Sampling points per axis", 129), Assert.Single(controller.Messages).Body);

            controller.Messages.Clear();
            var curve = controller.HydrateEquilibriumCurveCalculator;
            // The hydrate curve refuses a reversed pressure range and then a single point.
            // Messages are not cleared between the two, so each refusal adds one, two in all.
            curve.MinPressure = 20;
            curve.MaxPressure = 1;
            curve.MinPoints = 10;
            curve.Run(CancellationToken.None, null);
            Assert.False(curve.OutputValid);
            curve.MinPressure = 1;
            curve.MaxPressure = 20;
            curve.MinPoints = 1;
            curve.Run(CancellationToken.None, null);
            Assert.False(curve.OutputValid);
            Assert.Equal(2, controller.Messages.Count);
        }
    }
}
