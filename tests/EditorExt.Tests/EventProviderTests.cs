/*
 * Tests the event providers for ITopologyExtensionEvents, IControlPointContainerEvents,
 * IFeatureProgress and ITopologyExtensionEvents2 against SourceDouble, a managed connection point
 * container that records advised sinks by cookie. Each test builds a provider over a SourceDouble
 * and attaches handlers through the provider's _Event interface. It then calls Fire, which invokes
 * the source interface on every recorded sink, and checks which handlers ran and with what
 * arguments. Because Sinks shows what the provider advised and unadvised, the tests also check how
 * adding handlers, removing them and Dispose change the sinks on the source.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices.ComTypes;
using ESRI.ArcGIS.EditorExt;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using Xunit;

namespace EditorExt.Tests
{
    /// <summary>A managed connection point container with one connection point, as a native source would offer.</summary>
    sealed class SourceDouble : IConnectionPointContainer, IConnectionPoint
    {
        /// <summary>
        /// The GUID of the source interface passed to the constructor; FindConnectionPoint checks
        /// requests against it and GetConnectionInterface reports it.
        /// </summary>
        readonly Guid iid;
        /// <summary>
        /// Cookies start at 1 and only grow, so no cookie is handed out twice and a stale cookie
        /// fails Unadvise.
        /// </summary>
        int nextCookie = 1;
        public readonly Dictionary<int, object> Sinks = new Dictionary<int, object>();
        public SourceDouble(Type sourceInterface) { iid = sourceInterface.GUID; }

        public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
        {
            // A provider that asks for any other interface fails the test here instead of
            // receiving a connection point.
            Assert.Equal(iid, riid);
            ppCP = this;
        }
        public void Advise(object pUnkSink, out int pdwCookie) { pdwCookie = nextCookie++; Sinks.Add(pdwCookie, pUnkSink); }
        /// <summary>
        /// Remove returns false for a cookie that was never advised or was already unadvised, which
        /// makes the assert fail.
        /// </summary>
        public void Unadvise(int dwCookie) { Assert.True(Sinks.Remove(dwCookie)); }
        /// <summary>
        /// Iterates over a copy of the sinks, so a handler that unadvises while the event runs does
        /// not change the dictionary under the loop. Each sink is cast to T, so a sink that does
        /// not implement T throws InvalidCastException.
        /// </summary>
        public void Fire<T>(Action<T> call) { foreach (object sink in new List<object>(Sinks.Values)) call((T)sink); }

        public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum) { throw new NotSupportedException(); }
        public void GetConnectionInterface(out Guid pIID) { pIID = iid; }
        public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC) { ppCPC = this; }
        public void EnumConnections(out IEnumConnections ppEnum) { throw new NotSupportedException(); }
    }

    public class EventProviderTests
    {
        [Fact]
        public void TopologyHandlerIsAdvisedAndReceivesTheEvent()
        {
            var source = new SourceDouble(typeof(ITopologyExtensionEvents));
            ITopologyExtensionEvents_Event events = new ITopologyExtensionEvents_EventProvider(source);
            var hints = new List<esriTEEventHint>();
            events.OnActiveErrorsChanged += h => hints.Add(h);

            // Attaching one handler must leave exactly one sink advised; firing esriTEValidate
            // must then reach the handler once with that hint.
            Assert.Single(source.Sinks);
            source.Fire<ITopologyExtensionEvents>(s => s.OnActiveErrorsChanged(esriTEEventHint.esriTEValidate));
            Assert.Equal(esriTEEventHint.esriTEValidate, Assert.Single(hints));
        }

        [Fact]
        public void ControlPointHandlerChangesThePointItIsGiven()
        {
            var source = new SourceDouble(typeof(IControlPointContainerEvents));
            IControlPointContainerEvents_Event events = new IControlPointContainerEvents_EventProvider(source);
            string seen = null;
            // The handler's ref parameter writes back through the sink to the caller's point: X
            // goes from 1 to 11 and Y stays 2.
            events.ControlPointAdded += (string id, ref WKSPoint p) => { seen = id; p.X += 10; };

            var point = new WKSPoint { X = 1, Y = 2 };
            source.Fire<IControlPointContainerEvents>(s => s.ControlPointAdded("cp1", ref point));
            Assert.Equal("cp1", seen);
            Assert.Equal(11, point.X);
            Assert.Equal(2, point.Y);
        }

        [Fact]
        public void FeatureProgressStepReachesTheHandler()
        {
            var source = new SourceDouble(typeof(IFeatureProgress));
            IFeatureProgress_Event events = new IFeatureProgress_EventProvider(source);
            int steps = 0;
            events.Step += () => steps++;

            // Setting Position raises no handler; only the two Step calls count, so steps ends at
            // 2.
            source.Fire<IFeatureProgress>(s => { s.Position = 5; s.Step(); s.Step(); });
            Assert.Equal(2, steps);
        }

        [Fact]
        public void RemovingAHandlerUnadvisesOnlyItsOwnSink()
        {
            var source = new SourceDouble(typeof(ITopologyExtensionEvents2));
            ITopologyExtensionEvents2_Event events = new ITopologyExtensionEvents2_EventProvider(source);
            int first = 0, second = 0;
            ITopologyExtensionEvents2_OnTopologyGraphBuildEventHandler a = () => first++, b = () => second++;
            events.OnTopologyGraphBuild += a;
            events.OnTopologyGraphBuild += b;
            // After a and b are added and a is removed, one sink must remain, and firing must run
            // b once and never run a.
            events.OnTopologyGraphBuild -= a;

            Assert.Single(source.Sinks);
            source.Fire<ITopologyExtensionEvents2>(s => s.OnTopologyGraphBuild());
            Assert.Equal(0, first);
            Assert.Equal(1, second);
        }

        [Fact]
        public void DisposeUnadvisesEverySink()
        {
            var source = new SourceDouble(typeof(ITopologyExtensionEvents));
            var provider = new ITopologyExtensionEvents_EventProvider(source);
            ITopologyExtensionEvents_Event events = provider;
            int validated = 0;
            events.OnValidate += () => validated++;
            events.OnTopologySelectionChanged += () => { };
            events.OnCurrentTopologyChanged += () => { };

            // Dispose must leave no sink advised on the source, so firing afterwards reaches no
            // handler and validated stays 0.
            provider.Dispose();
            Assert.Empty(source.Sinks);
            source.Fire<ITopologyExtensionEvents>(s => s.OnValidate());
            Assert.Equal(0, validated);
        }
    }
}
