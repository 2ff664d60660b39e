/*
 * Runs a gazetteer search from ArcMap, then moves the map to the match and marks it. RunSearch
 * builds a Locator from the selected configuration entry with CreateLocator, lets LocatorPopupForm
 * do the search, clears earlier result graphics and passes the match to AddPoint. AddPoint
 * converts the matched point and envelope into the focus map's spatial reference through the two
 * ConvertToCoordinateSystem overloads. It moves the view by panning or zooming, then either
 * flashes the location or adds a named marker and a balloon callout. All result graphics share one
 * element name, so ClearGraphics and the AfterDraw handler can find them. CalloutAdded and
 * CurrentEnvelope carry state from AddCallout to that handler, which moves the callout text when
 * the view width changes.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.CacheEngine;
using ZALLETIA.LocatorHub.Client.Configuration;
using ESRI.ArcGIS.GISClient;
using UniformGazetteerAddin.Dialogs;
using Point = ESRI.ArcGIS.Geometry.Point;
using Envelope = ZALLETIA.LocatorHub.Client.Envelope;
using Color = System.Drawing.Color;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// The application extension part.
    /// </summary>
    public class UniformGazExtension : ESRI.ArcGIS.Desktop.AddIns.Extension
    {
       

        /// <summary>
        /// Name given to both the marker element and the callout text element. ClearGraphics
        /// deletes by this name and the AfterDraw handler searches by it, so other graphics in the
        /// basic graphics layer are left alone.
        /// </summary>
        private const string LOCATOR_ELEMENT_NAME = "LocatorElement";

        /// <summary>
        /// Built once in the constructor and kept, so the same delegate instance is used for every
        /// -= and +=. Removing a newly built delegate would not match the one already attached.
        /// </summary>
        private IActiveViewEvents_AfterDrawEventHandler AfterDrawEventHandler;

        /// <summary>
        /// The active view whose AfterDraw event is currently subscribed. It stays null until the
        /// first callout is added, and AddCallout compares the document's current view against it.
        /// </summary>
        private IActiveViewEvents_Event activeViewEvents = null;

        #region Private Variables

        /// <summary>
        /// Current Instance of Uniform Gaz Extension
        /// </summary>
        private static UniformGazExtension s_extension;
        /// <summary>
        /// Has a callout been added to the map
        /// </summary>
        private bool CalloutAdded { get; set; }

        /// <summary>
        /// The current Envelope of the ArcMap
        /// </summary>
        public IEnvelope CurrentEnvelope { get; set; }
        #endregion

        /// <summary>
        /// Stores itself in s_extension so the static Current property can hand this instance to
        /// other add-in components.
        /// </summary>
        public UniformGazExtension()
        {
            // Set the instance
            s_extension = this;
            // Binds the AfterDraw handler here, but it is only attached to a view later, in
            // AddCallout.
            AfterDrawEventHandler = new IActiveViewEvents_AfterDrawEventHandler(activeViewEvents_AfterDraw);
        }

        /// <summary>
        /// Gets the current extension.
        /// </summary>
        /// <value>The current extension.</value>
        internal static UniformGazExtension Current
        {
            // When no instance exists yet, it asks ArcMap for the extension by its add-in ID. The
            // returned object is not used. s_extension only gets a value if that lookup causes the
            // constructor to run, so the getter can still return null.
            get
            {
                // If the variable doesn't have a value
                if (s_extension== null)
                {
                    // Get the add in to activate the UniformGazExtension
                    UID id = new UIDClass();
                    id.Value = ThisAddIn.IDs.UniformGazExtension;
                    var addIn = ArcMap.Application.FindExtensionByCLSID(id);
                }
                return s_extension;
            }
        }
        protected override void OnShutdown()
        {
           
        }
        #region Forms
        /// <summary>
        /// Convert a Locator point to an ESRI point of the ArcMap coordinate system
        /// </summary>
        /// <param name="point">point to convert</param>
        /// <param name="spatialReference">ESPG number for co-oridnate system to use</param>
        /// <param name="mapSpatialReference">The co-ordinate system to convert to</param>
        /// <returns>Point that converted</returns>
        private Point ConvertLocatorToPoint(ZALLETIA.LocatorHub.Client.Point point, int spatialReference, ISpatialReference mapSpatialReference)
        {
            // Stays null if the conversion throws, so callers receive null after the error has
            // been shown.
            Point convertedPoint = null;
            try
            {
                // Projection is done on the LocatorHub point type first. Only the resulting X and
                // Y are copied into the ArcObjects point, so any Z value is dropped here.
                ZALLETIA.LocatorHub.Client.Point mapPoint = ConvertToCoordinateSystem(point, spatialReference, mapSpatialReference);
                convertedPoint = new Point();
                convertedPoint.PutCoords(mapPoint.X, mapPoint.Y);
            }
            catch (Exception exc)
            {
                // The error is reported and swallowed, and the method falls through to return
                // null.
                ShowError( exc);
            }

            return convertedPoint;
        }

        /// <summary>
        /// Add a callout on the ArcMap map display
        /// </summary>
        /// <param name="point">The point to display the callout at</param>
        /// <param name="LocatorDescription">The LocatorDescription from the LocateResultList returned from the lLocator</param>
        private void AddCallout(Point point, string LocatorDescription)
        {
            // Subscribes to redraw events, reads the view extent, and builds a rounded-rectangle
            // balloon callout anchored at the point. The text element holding the description is
            // added to the basic graphics layer.
            try
            {
                IMxDocument doc = ((IMxDocument)(ArcMap.Application.Document));

                // Failures while hooking the AfterDraw event are ignored, so the callout is still
                // drawn even if it cannot later be repositioned on zoom.
                try
                {
                    IActiveViewEvents_Event currentViewEvents = doc.ActiveView as IActiveViewEvents_Event;
                    // The handler is moved only when the document's active view has changed since
                    // the last callout, for example on the first call.
                    if (currentViewEvents != activeViewEvents)
                    {
                        activeViewEvents = doc.ActiveView as IActiveViewEvents_Event;
                        // Removing before adding leaves exactly one subscription of this delegate
                        // on the view, even if it was already attached.
                        activeViewEvents.AfterDraw -= AfterDrawEventHandler;
                        activeViewEvents.AfterDraw += AfterDrawEventHandler;
                    }
                }
                catch (Exception)
                { 
                
                }
                   

                IMap map = doc.FocusMap;
                IActiveView activeView = doc.ActiveView;
                // Records the extent at the moment of adding. The AfterDraw handler compares later
                // extents against this to detect a zoom.
                CurrentEnvelope = activeView.Extent;

                // Create textsymbol with balloon callout background
                IFormattedTextSymbol textSymbol = new TextSymbol();
                ICallout callout = new BalloonCallout();

                (callout as IBalloonCallout).Style = esriBalloonCalloutStyle.esriBCSRoundedRectangle;
                // The balloon callout serves as the text symbol's background. Its AnchorPoint is
                // where the balloon's leader points, while the element geometry set below is where
                // the text box sits.
                textSymbol.Background = callout as ITextBackground;
                callout.AnchorPoint = point; // new point in map coordinates
                // A tolerance of zero keeps the leader drawn however close the text is to the
                // anchor.
                callout.LeaderTolerance = 0;               

                // create textelement using the textsymbol
                ITextElement textElement = new TextElement();

                // The locator packs multi-line descriptions into one string with this separator
                // token. Each token becomes a line break in the callout text.
                string description = LocatorDescription.Replace("|LOCATOR_SEPARATOR|", Environment.NewLine);
                
                textElement.Text = description;
                IElement element = textElement as IElement;
                // The point is cloned so that moving the text position does not also move the
                // anchor point held by the callout.
                IPoint leftLowerPoint = ((IClone)point).Clone() as IPoint;
                // Offsets the text left and up by one thirtieth of the current view width, both in
                // map units. For example, with an extent 3000 units wide, a point at (500, 800)
                // puts the text at (400, 900). The AfterDraw handler repeats this formula when the
                // width changes.
                leftLowerPoint.PutCoords(point.X - (activeView.Extent.Width / 30), point.Y + activeView.Extent.Width / 30);
                element.Geometry = leftLowerPoint; // new point in map coordinates
                textElement.Symbol = textSymbol;
                (textElement as IElementProperties).Name = LOCATOR_ELEMENT_NAME;


                // Adding to the map's graphics container requires the basic graphics layer to be
                // the active one, or the element would go into another graphics layer.
                map.ActiveGraphicsLayer = map.BasicGraphicsLayer as ILayer;
                IGraphicsContainer graphicsContainer = map as IGraphicsContainer;

                // Index 0 inserts the element at the front of the container's order.
                graphicsContainer.AddElement(textElement as IElement, 0);
                element.Activate(activeView.ScreenDisplay);
                // Only the graphics phase is redrawn, so layers are not redrawn just to show the
                // callout.
                activeView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, null, null);
                // This flag enables the AfterDraw repositioning logic until ClearGraphics resets
                // it.
                CalloutAdded = true;
            }
            catch (Exception exc)
            {
                ShowError( exc);
            }
        }

        /// <summary>
        /// Converts the place name or address to a point on the ArcMap map display, points to it and auto-zooms into it.
        /// </summary>
        /// <param name="matchResult"></param>
        private void AddPoint(ZALLETIA.LocatorHub.Client.MatchResult matchResult)
        {
            // Converts the match to map coordinates, moves the view first, and then draws. The
            // callout offset and the flash drawing both rely on the extent after the move.
            try
            {
                IMxDocument doc = ((IMxDocument)(ArcMap.Application.Document));
                IMap map = doc.FocusMap;
                IActiveView activeView = doc.ActiveView;


                // The matched record carries its location under the LOCATOR_POINT key, in the
                // coordinate system given by ReturnedCoordinateSystem.
                Point point = ConvertLocatorToPoint((ZALLETIA.LocatorHub.Client.Point)matchResult.MatchedRecord.GetValue("LOCATOR_POINT"), matchResult.ReturnedCoordinateSystem, map.SpatialReference);

                MoveToLocation(point, map, matchResult);

                // The LOCATOR_ENVELOPE key gives the extent of the match. An envelope with zero
                // width or zero height is treated as a plain point below.
                ZALLETIA.LocatorHub.Client.Envelope envelope = ((Envelope)((ZALLETIA.LocatorHub.Client.LocatorResultRow)matchResult.MatchedRecord).GetValue("LOCATOR_ENVELOPE"));
                // A real area is found only when both sides have extent. For example,
                // XMin=XMax=100 with YMin=0 and YMax=50 takes the point branch.
                if (envelope.XMax != envelope.XMin && envelope.YMax != envelope.YMin)
                {
                    // With flashing enabled, an area match flashes its outline, while the callout
                    // path is the same as for a point match.
                    if (UniformGazConfiguration.Current.UseFlash)
                    {
                        FlashAnEnvelope(envelope, activeView, matchResult, map);
                    }
                    else
                    {
                        PointAndCallout(point, map, activeView, matchResult);
                    }
                }
                else
                {
                    if (UniformGazConfiguration.Current.UseFlash)
                    {
                        // Flashing only draws temporary XOR graphics, so no marker or callout
                        // remains on the map afterwards.
                        FlashAPoint(point, activeView);
                    }
                    else
                    {
                        PointAndCallout(point, map, activeView, matchResult);
                    }

                }
                
            }
            catch (Exception exc)
            {
                ShowError( exc);
            }
        }

        /// <summary>
        /// Create a point on the ArcMap map display and add a callout
        /// </summary>
        /// <param name="point">Point to show</param>
        /// <param name="map">Current Focus Map of Arcmap</param>
        /// <param name="activeView">Current ActiveView of ArcMap</param>
        /// <param name="matchResult">Matched result which contains the placename and locator Description</param>
        private void PointAndCallout(Point point, IMap map, IActiveView activeView, MatchResult matchResult)
        {
            // Draws a size-10 blue diamond marker at the point as a permanent graphics element
            // named like the callout, then adds the description callout at the same point.
            try
            {
                ISimpleMarkerSymbol markerSymbol = new SimpleMarkerSymbol();
                markerSymbol.Size = 10;
                markerSymbol.Style = esriSimpleMarkerStyle.esriSMSDiamond;

                // Set color
                IRgbColor color = new RgbColor();
                // The ArcObjects colour is filled from the .NET Blue colour channel by channel,
                // because the two colour types are different.
                color.Red = Color.Blue.R;
                color.Green = Color.Blue.G;
                color.Blue = Color.Blue.B;
                markerSymbol.Color = color;

                IMarkerElement markerElement = new MarkerElement();
                markerElement.Symbol = markerSymbol;
                IElement element = markerElement as IElement;
                element.Geometry = point; // new point in map coordinates
                IElementProperties elementProperties = markerElement as IElementProperties;
                // The shared name lets ClearGraphics remove this marker along with the callout.
                elementProperties.Name = LOCATOR_ELEMENT_NAME;

                // Draw the image
                map.ActiveGraphicsLayer = map.BasicGraphicsLayer as ILayer;
                IGraphicsContainer graphicsContainer = map as IGraphicsContainer;

                graphicsContainer.AddElement(element, 0);
                element.Activate(activeView.ScreenDisplay);
                activeView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, null, null);
                // The LOCATOR_DESCRIPTION value is turned into text with ToString. A missing value
                // would throw here and end up in this method's catch block.
                AddCallout(point, matchResult.MatchedRecord.GetValue("LOCATOR_DESCRIPTION").ToString());
            }
            catch (Exception exc)
            {
                ShowError( exc);
            }
        }

        /// <summary>
        /// Flashes a point on the ArcMap map display
        /// </summary>
        /// <param name="point">Point to flash</param>
        /// <param name="activeView">Current ActiveView of ArcMap</param>
        private void FlashAPoint(Point point, IActiveView activeView)
        {
            // Flashes a green circle at the point by drawing it straight onto the screen display,
            // without adding any element to the map.
            try
            {
                // create a marker symbol for the point
                ISimpleMarkerSymbol markerSymbol = new SimpleMarkerSymbol();

                // Style and size match the permanent marker, but the circle shape and green colour
                // set the flash apart from it.
                markerSymbol.Style = esriSimpleMarkerStyle.esriSMSCircle;
                markerSymbol.Size = 10;
                IRgbColor color = new RgbColor();
                // Only the green component is set here, to 128.
                color.Green = 128;
                markerSymbol.Color = color;
                ISymbol markerSym = markerSymbol as ISymbol;

                // create the rop code required to be passed to the display like so.
                markerSym.ROP2 = esriRasterOpCode.esriROPNotXOrPen;

                // Create a screen display and get the IDisplay interface
                IDisplay display = activeView.ScreenDisplay;

                // Start drawing, without a screen cache
                display.StartDrawing(display.hDC, ((short)(esriScreenCache.esriNoScreenCache)));

                // Set the given geometry and the symbol and call DrawPoint().
                IGeometry pGeometry = point;
                // With the NotXOrPen raster operation, drawing the same geometry twice restores
                // the pixels underneath. Each loop pass therefore shows the point and then erases
                // it.
                display.SetSymbol(markerSym);

                // flash 4 times
                int count;
                // Four passes of two 250 ms pauses block the calling thread for about two seconds
                // in total.
                for (count = 0; count < 4; count++)
                {
                    // Show the geometry
                    display.DrawPoint(pGeometry);

                    // wait a bit
                    System.Threading.Thread.Sleep(250);

                    // turn it off
                    display.DrawPoint(pGeometry);

                    // wait a bit
                    System.Threading.Thread.Sleep(250);
                }

                // release the display 
                display.FinishDrawing();
            }
            catch (Exception exc)
            {
                ShowError( exc);
            }
        }

        /// <summary>
        /// Flashes an envelope on the ArcMap map display
        /// </summary>
        /// <param name="envelope">Envelope to flash</param>
        /// <param name="activeView">Current ActiveView of ArcMap</param>
        /// <param name="matchResult">Matched result which contains the placename and locator Description</param>
        /// <param name="map">Current Focus Map of Arcmap</param>
        private void FlashAnEnvelope(ZALLETIA.LocatorHub.Client.Envelope envelope, IActiveView activeView, ZALLETIA.LocatorHub.Client.MatchResult matchResult, IMap map)
        {
            // Flashes the match envelope as a dashed green outline, drawn directly on the screen
            // display with the same show-then-erase technique as FlashAPoint.
            try
            {
                // Create line symbol for envelope
                SimpleLineSymbol lineSymbol = new SimpleLineSymbol();
                IRgbColor color = new RgbColor();
                color.Green = 128;
                lineSymbol.Color = color;
                lineSymbol.Style = esriSimpleLineStyle.esriSLSDash;
                lineSymbol.Width = 2;

                ISymbol lineSym = lineSymbol as ISymbol;

                // create the rop code required to be passed to the display
                lineSym.ROP2 = esriRasterOpCode.esriROPNotXOrPen;

                // Create a screen display and get the IDisplay interface
                IDisplay display = activeView.ScreenDisplay;

                // Start drawing, without a screen cache
                display.StartDrawing(display.hDC, ((short)(esriScreenCache.esriNoScreenCache)));

                // The envelope comes in the locator's coordinate system and must be converted to
                // the map's before it is drawn on the map display.
                ZALLETIA.LocatorHub.Client.Envelope outputEnvelope = ConvertToCoordinateSystem(envelope, matchResult.ReturnedCoordinateSystem, map.SpatialReference);

                // Create polyline and add envelope
                Polyline pGeometry = new PolylineClass();
                // A polyline is used instead of a polygon, so only an outline is drawn with the
                // line symbol. The corners go counter-clockwise from lower-left.
                IPointCollection points = (IPointCollection)pGeometry;
                // Missing.Value fills the optional before and after arguments of AddPoint, so each
                // point is appended to the end.
                object missing = Missing.Value;
                Point p1 = new PointClass();
                p1.X = outputEnvelope.XMin;
                p1.Y = outputEnvelope.YMin;
                points.AddPoint(p1, ref missing, ref missing);

                Point p2 = new PointClass();
                p2.X = outputEnvelope.XMax;
                p2.Y = outputEnvelope.YMin;
                points.AddPoint(p2, ref missing, ref missing);

                Point p3 = new PointClass();
                p3.X = outputEnvelope.XMax;
                p3.Y = outputEnvelope.YMax;
                points.AddPoint(p3, ref missing, ref missing);

                Point p4 = new PointClass();
                p4.X = outputEnvelope.XMin;
                p4.Y = outputEnvelope.YMax;
                points.AddPoint(p4, ref missing, ref missing);
                // The first corner is added again to close the outline. Without it, the left side
                // of the rectangle would not be drawn.
                points.AddPoint(p1, ref missing, ref missing);

                IGeometry geometry = pGeometry as IGeometry;

                // Set the symbol and call DrawPolyline().
                display.SetSymbol(lineSym);

                // flash 4 times
                for (int count = 0; count < 4; count++)
                {
                    // Show the geometry
                    display.DrawPolyline(geometry);

                    // wait a bit
                    System.Threading.Thread.Sleep(250);

                    // turn it off
                    display.DrawPolyline(geometry);

                    // wait a bit
                    System.Threading.Thread.Sleep(250);
                }

                // release the display 
                display.FinishDrawing();

                // Refresh the canvas
                display.StartDrawing(display.hDC, 0);
                // An empty drawing session after the flash is this method's way of refreshing the
                // canvas.
                display.FinishDrawing();

            }
            catch (Exception exc)
            {
                ShowError( exc);
            }
        }

        /// <summary>
        /// Will move the location of ArcMap, by either panning to the point or auto-zooming to a set scale
        /// </summary>
        /// <param name="point">Point to move to</param>
        /// <param name="map">Current Focus Map of Arcmap</param>
        /// <param name="matchResult">Matched result which contains the placename and locator Description. If the locator Envenlope, will auro-zoom to that instead.</param>
        private void MoveToLocation(IPoint point, IMap map, ZALLETIA.LocatorHub.Client.MatchResult matchResult)
        {
            // Pan mode keeps the current scale and only recentres the view. Zoom mode fits an area
            // match with a margin, or sets the configured scale for a point match.
            try
            {
                if (UniformGazConfiguration.Current.UsePan)
                {
                    PanTo(point);
                }
                else
                {
                    // The envelope is read again here from the matched record, independently of
                    // AddPoint.
                    ZALLETIA.LocatorHub.Client.Envelope envelope = ((Envelope)matchResult.MatchedRecord.GetValue("LOCATOR_ENVELOPE"));

                    if (envelope.XMax != envelope.XMin && envelope.YMax != envelope.YMin)
                    {
                        ZALLETIA.LocatorHub.Client.Envelope outputEnvelope = ConvertToCoordinateSystem(envelope, matchResult.ReturnedCoordinateSystem,map.SpatialReference);
                        // The width and height are measured after conversion, so the margin is in
                        // map units.
                        double width = outputEnvelope.XMax - outputEnvelope.XMin;
                        double height = outputEnvelope.YMax - outputEnvelope.YMin;
                        double margin = 0;

                        // Margin of a tenth of the longer side
                        if (width >= height)
                        {
                            // Example: a converted envelope 200 wide and 100 tall gives a margin
                            // of 20. The view is set to 240 by 140, with 20 units of space on
                            // every side.
                            margin = width / 10;
                        }
                        else
                        {
                            margin = height / 10;
                        }
                        IEnvelope env = new EnvelopeClass();
                        // The new envelope is tagged with the map's spatial reference because its
                        // coordinates are already converted into it.
                        env.SpatialReference = map.SpatialReference;
                        env.PutCoords(outputEnvelope.XMin-margin, outputEnvelope.YMin-margin, outputEnvelope.XMax+margin, outputEnvelope.YMax+margin);
                        ZoomTo(env);
                    }
                    else
                    {
                        // A point match has no area to fit, so the view is centred on it at the
                        // configured scale.
                        ZoomTo(point, UniformGazConfiguration.Current.ZoomScale);
                    }
                }
            }
            catch (Exception exc)
            {
                ShowError( exc);
            }
        }
        /// <summary>
        /// Zoom to the envelope
        /// </summary>
        /// <param name="envelope">Zoom to this envelope</param>
        private void ZoomTo(IEnvelope envelope)
        {
            // Sets the focus map's extent directly to the given envelope. ArcMap may adjust it to
            // fit the window's aspect ratio.
            try
            {
                IMxDocument mxDocument = null;
                IActiveView activeView = null;
                mxDocument = ArcMap.Application.Document as IMxDocument;
                // This works on the focus map's view rather than on the document's ActiveView.
                activeView = (IActiveView)mxDocument.FocusMap;

                activeView.Extent = envelope;

                activeView.Refresh();
                // Pending Windows messages are processed so the refresh can paint before the
                // caller starts drawing on the display.
                Application.DoEvents();
            }
            catch (Exception exc)
            {
                ShowError( exc);
            }
        }

        /// <summary>
        /// Zoom to a location by setting the scale
        /// </summary>
        /// <param name="point">Point to zoom to</param>
        /// <param name="scale">Scale to use when automic auto zooming</param>
        private void ZoomTo(IPoint point, int scale)
        {
            // Recentres the current extent on the point without changing its size, then applies
            // the requested scale.
            try
            {
                IMxDocument mxDocument = null;
                IActiveView activeView = null;
                IEnvelope newEnvelope = null;

                mxDocument = ArcMap.Application.Document as IMxDocument;
                activeView = (IActiveView)mxDocument.FocusMap;
                // Envelope returns an envelope object separate from the view extent. It is changed
                // here and then assigned back so the view takes the new value.
                newEnvelope = activeView.Extent.Envelope;

                // A point's envelope has zero size, so its lower-left corner is the point itself.
                // CenterAt moves the extent so its centre lands there.
                newEnvelope.CenterAt(point.Envelope.LowerLeft);
                activeView.Extent = newEnvelope;
                // Scale is set after centring, so the scale change applies to an extent already
                // centred on the point.
                mxDocument.FocusMap.MapScale = scale;
                activeView.Refresh();
            }
            catch (Exception exc)
            {
                ShowError( exc);
            }
        }

        /// <summary>
        /// Pan to a point
        /// </summary>
        /// <param name="point">Point to pan to</param>
        private void PanTo(IPoint point)
        {
            // Same recentring as the scale-based ZoomTo, but keeps the current extent size and
            // therefore the current scale.
            try
            {
                IMxDocument mxDocument = null;
                IActiveView activeView = null;
                IEnvelope newEnvelope = null;

                mxDocument = ArcMap.Application.Document as IMxDocument;
                activeView = (IActiveView)mxDocument.FocusMap;
                newEnvelope = activeView.Extent.Envelope;

                newEnvelope.CenterAt(point.Envelope.LowerLeft);
                activeView.Extent = newEnvelope;

                activeView.Refresh();
                Application.DoEvents();
            }
            catch (Exception exc)
            {
                ShowError( exc);
            }
        }

        #endregion

        #region ConvertCoordinate
        /// <summary>
        /// Convert a miniumn bounding rectangle from one coordinate system to another
        /// </summary>
        /// <param name="inEnvelope">Input envelope</param>
        /// <param name="inDataCoordinateSystem">Source coordinate system</param>
        /// <param name="destSpatialReference">Destination coordinate spatial system</param>
        /// <returns>Converted envelope</returns>
        public Envelope ConvertToCoordinateSystem(Envelope inEnvelope, int inDataCoordinateSystem, ISpatialReference destSpatialReference)
        {
            // With no destination spatial reference, the input envelope instance is returned
            // unchanged, with no conversion.
            if (destSpatialReference == null)
            {
                return inEnvelope;
            }
            else
            {
                ISpatialReferenceFactory2 srFactory = new SpatialReferenceEnvironmentClass();
                // The source spatial reference is created from the factory code the locator
                // reports. An unknown code makes this call throw, and this method passes that on
                // to its caller.
                ISpatialReference srSource = srFactory.CreateSpatialReference(inDataCoordinateSystem);
                IEnvelope envelope = new EnvelopeClass();
                envelope.PutCoords(inEnvelope.XMin, inEnvelope.YMin, inEnvelope.XMax, inEnvelope.YMax);
                envelope.SpatialReference = srSource;
                // IGeometry2 gives access to ProjectEx, which accepts an explicit geographic
                // transformation, unlike the plain Project used in the fallback branch.
                IGeometry2 g2 = envelope as IGeometry2;

                // Specific source and destination factory-code pairs get an explicit
                // transformation by code. Any pair not listed relies on Project and the default
                // behaviour of the spatial reference library.
                if ((inDataCoordinateSystem == 27700) && (destSpatialReference.FactoryCode == 4326))
                {
                    IGeoTransformation transform = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, transform, false, 0, 0);

                }
                if ((inDataCoordinateSystem == 27700) && (destSpatialReference.FactoryCode == 3857))
                {
                    IGeoTransformation transform = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, transform, false, 0, 0);
                }
                else if ((inDataCoordinateSystem == 4326) && (destSpatialReference.FactoryCode == 27700))
                {
                    IGeoTransformation transform = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    // The same transformation as the forward case is applied in reverse direction,
                    // to go the other way between the two coordinate systems.
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformReverse, transform, false, 0, 0);
                }
                else if ((inDataCoordinateSystem == 27700) && (destSpatialReference.FactoryCode == 102113))
                {
                    // 27700 -> 4326 -> 102113

                    // 27700 -> 4326
                    IGeoTransformation transform1 = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    // 4326 -> 102113
                    IGeoTransformation transform2 = srFactory.CreateGeoTransformation(108100) as IGeoTransformation;
                    //combine the number of transformations
                    ICompositeGeoTransformation compositeTransform = new CompositeGeoTransformationClass();
                    // The composite runs its steps in the order added, each in its own direction.
                    // ProjectEx then applies the whole chain forward.
                    compositeTransform.Add(esriTransformDirection.esriTransformForward, transform1);
                    compositeTransform.Add(esriTransformDirection.esriTransformReverse, transform2);
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, compositeTransform, false, 0, 0);
                }
                else if ((inDataCoordinateSystem == 102113) && (destSpatialReference.FactoryCode == 27700))
                {
                    // 102113 -> 4326 -> 27700

                    // 102113 -> 4326
                    IGeoTransformation transform1 = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    // 4326 -> 27700
                    IGeoTransformation transform2 = srFactory.CreateGeoTransformation(108100) as IGeoTransformation;
                    //combine the number of transformations
                    ICompositeGeoTransformation compositeTransform = new CompositeGeoTransformationClass();
                    // The chain for the opposite direction is built in reverse order, with each
                    // step's direction swapped, mirroring the forward branch above.
                    compositeTransform.Add(esriTransformDirection.esriTransformForward, transform2);
                    compositeTransform.Add(esriTransformDirection.esriTransformReverse, transform1);
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, compositeTransform, false, 0, 0);
                }
                else if ((inDataCoordinateSystem == 27700) && (destSpatialReference.FactoryCode == 102100))
                {
                    // 27700 -> 4326 -> 102100

                    // 27700 -> 4326
                    IGeoTransformation transform1 = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    // 4326 -> 102100
                    IGeoTransformation transform2 = srFactory.CreateGeoTransformation(108100) as IGeoTransformation;
                    //combine the number of transformations
                    ICompositeGeoTransformation compositeTransform = new CompositeGeoTransformationClass();
                    compositeTransform.Add(esriTransformDirection.esriTransformForward, transform1);
                    compositeTransform.Add(esriTransformDirection.esriTransformReverse, transform2);
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, compositeTransform, false, 0, 0);
                }
                else if ((inDataCoordinateSystem == 102100) && (destSpatialReference.FactoryCode == 27700))
                {
                    // 102100 -> 4326 -> 27700

                    // 102100 -> 4326
                    IGeoTransformation transform1 = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    // 4326 -> 27700
                    IGeoTransformation transform2 = srFactory.CreateGeoTransformation(108100) as IGeoTransformation;
                    //combine the number of transformations
                    ICompositeGeoTransformation compositeTransform = new CompositeGeoTransformationClass();
                    compositeTransform.Add(esriTransformDirection.esriTransformForward, transform2);
                    compositeTransform.Add(esriTransformDirection.esriTransformReverse, transform1);
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, compositeTransform, false, 0, 0);
                }
                else
                {
                    // Project converts using whatever the spatial references imply, without naming
                    // a transformation.
                    g2.Project(destSpatialReference);
                }

                // Only the projected bounds are copied into a new LocatorHub envelope. The
                // ArcObjects envelope is not returned.
                return new Envelope(envelope.XMin, envelope.YMin, envelope.XMax, envelope.YMax);
            }
        }

        /// <summary>
        /// Convert point between coordinate systems
        /// </summary>
        /// <param name="inPoint">Input point</param>
        /// <param name="inDataCoordinateSystem">Source co-ordinate system</param>
        /// <param name="destSpatialReference">Destination co-oridnate system</param>
        /// <returns>Converted point</returns>
        public ZALLETIA.LocatorHub.Client.Point ConvertToCoordinateSystem(ZALLETIA.LocatorHub.Client.Point inPoint, int inDataCoordinateSystem, ISpatialReference destSpatialReference)
        {
            // The source point is built and tagged before the null check, so an invalid source
            // code throws even when no destination is given.
            ISpatialReferenceFactory2 srFactory = new SpatialReferenceEnvironmentClass();
            ISpatialReference srSource = srFactory.CreateSpatialReference(inDataCoordinateSystem);
            IPoint newPoint = new PointClass();
            newPoint.PutCoords(inPoint.X, inPoint.Y);
            // Z is optional on the LocatorHub point and is copied only when present, so 2D points
            // stay 2D through the projection.
            if (inPoint.Z != null)
            {
                newPoint.Z = inPoint.Z.Value;
            }
            newPoint.SpatialReference = srSource;

            if (destSpatialReference == null)
            {
                // When there is no destination, the same input instance is returned without
                // projection.
                return inPoint;
            }
            else
            {
                IGeometry2 g2 = newPoint as IGeometry2;

                // The factory-code pairs mirror the envelope overload, but this overload also
                // handles conversion from code 3857 back to 27700.
                if ((inDataCoordinateSystem == 27700) && (destSpatialReference.FactoryCode == 4326))
                {
                    IGeoTransformation transform = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, transform, false, 0, 0);

                }
                else if ((inDataCoordinateSystem == 4326) && (destSpatialReference.FactoryCode == 27700))
                {
                    IGeoTransformation transform = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformReverse, transform, false, 0, 0);
                }
                else if ((inDataCoordinateSystem == 27700) && (destSpatialReference.FactoryCode == 102113))
                {
                    // 27700 -> 4326 -> 102113

                    // 27700 -> 4326
                    IGeoTransformation transform1 = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    // 4326 -> 102113
                    IGeoTransformation transform2 = srFactory.CreateGeoTransformation(108100) as IGeoTransformation;
                    //combine the number of transformations
                    ICompositeGeoTransformation compositeTransform = new CompositeGeoTransformationClass();
                    compositeTransform.Add(esriTransformDirection.esriTransformForward, transform1);
                    compositeTransform.Add(esriTransformDirection.esriTransformReverse, transform2);
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, compositeTransform, false, 0, 0);
                }
                else if ((inDataCoordinateSystem == 102113) && (destSpatialReference.FactoryCode == 27700))
                {
                    // 102113 -> 4326 -> 27700

                    // 102113 -> 4326
                    IGeoTransformation transform1 = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    // 4326 -> 27700
                    IGeoTransformation transform2 = srFactory.CreateGeoTransformation(108100) as IGeoTransformation;
                    //combine the number of transformations
                    ICompositeGeoTransformation compositeTransform = new CompositeGeoTransformationClass();
                    compositeTransform.Add(esriTransformDirection.esriTransformForward, transform2);
                    compositeTransform.Add(esriTransformDirection.esriTransformReverse, transform1);
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, compositeTransform, false, 0, 0);
                }
                else if ((inDataCoordinateSystem == 27700) && (destSpatialReference.FactoryCode == 102100))
                {
                    // 27700 -> 4326 -> 102100

                    // 27700 -> 4326
                    IGeoTransformation transform1 = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    // 4326 -> 102100
                    IGeoTransformation transform2 = srFactory.CreateGeoTransformation(108100) as IGeoTransformation;
                    //combine the number of transformations
                    ICompositeGeoTransformation compositeTransform = new CompositeGeoTransformationClass();
                    compositeTransform.Add(esriTransformDirection.esriTransformForward, transform1);
                    compositeTransform.Add(esriTransformDirection.esriTransformReverse, transform2);
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, compositeTransform, false, 0, 0);
                }
                else if ((inDataCoordinateSystem == 102100) && (destSpatialReference.FactoryCode == 27700))
                {
                    // 102100 -> 4326 -> 27700

                    // 102100 -> 4326
                    IGeoTransformation transform1 = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    // 4326 -> 27700
                    IGeoTransformation transform2 = srFactory.CreateGeoTransformation(108100) as IGeoTransformation;
                    //combine the number of transformations
                    ICompositeGeoTransformation compositeTransform = new CompositeGeoTransformationClass();
                    compositeTransform.Add(esriTransformDirection.esriTransformForward, transform2);
                    compositeTransform.Add(esriTransformDirection.esriTransformReverse, transform1);
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, compositeTransform, false, 0, 0);
                }
                else if ((inDataCoordinateSystem == 27700) && (destSpatialReference.FactoryCode == 3857))
                {
                    // 27700 -> 4326 -> 3857

                    // 27700 -> 4326
                    IGeoTransformation transform1 = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    // 4326 -> 3857
                    IGeoTransformation transform2 = srFactory.CreateGeoTransformation(108100) as IGeoTransformation;
                    //combine the number of transformations
                    ICompositeGeoTransformation compositeTransform = new CompositeGeoTransformationClass();
                    compositeTransform.Add(esriTransformDirection.esriTransformForward, transform1);
                    compositeTransform.Add(esriTransformDirection.esriTransformReverse, transform2);
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, compositeTransform, false, 0, 0);
                }
                else if ((inDataCoordinateSystem == 3857) && (destSpatialReference.FactoryCode == 27700))
                {
                    // 3857 -> 4326 -> 27700

                    // 3857 -> 4326
                    IGeoTransformation transform1 = srFactory.CreateGeoTransformation(1314) as IGeoTransformation;
                    // 4326 -> 27700
                    IGeoTransformation transform2 = srFactory.CreateGeoTransformation(108100) as IGeoTransformation;
                    //combine the number of transformations
                    ICompositeGeoTransformation compositeTransform = new CompositeGeoTransformationClass();
                    compositeTransform.Add(esriTransformDirection.esriTransformForward, transform2);
                    compositeTransform.Add(esriTransformDirection.esriTransformReverse, transform1);
                    g2.ProjectEx(destSpatialReference, esriTransformDirection.esriTransformForward, compositeTransform, false, 0, 0);
                }
                else
                {
                    // Any pair not listed falls back to Project with no explicit transformation.
                    g2.Project(destSpatialReference);
                }

                // The result matches the input's dimension: a Z value goes into the output only if
                // the input point had one.
                if (inPoint.Z != null)
                {
                    return new ZALLETIA.LocatorHub.Client.Point(newPoint.X, newPoint.Y, newPoint.Z);
                }
                else
                {
                    return new ZALLETIA.LocatorHub.Client.Point(newPoint.X, newPoint.Y);
                }
            }
        }

        #endregion

        /// <summary>
        /// Runs a search using the selected locator
        /// </summary>
        internal void RunSearch()
        {
            // Reads the selected locator, query text and target from the toolbar controls, runs
            // the search through LocatorPopupForm, and either shows the match on the map or
            // reports why nothing matched.
            try
            {
                // Returns without doing anything when no locator is selected in the combo.
                if (LocatorCombo.Current.SelectedIndex == -1)
                {
                    return;
                }

                // The combo's selected index is used directly as the index into the configured
                // locator list, so the two must stay in the same order.
                OnlineLocator locator = UniformGazConfiguration.Current.Locators[LocatorCombo.Current.SelectedIndex];
                Locator locat = CreateLocator(locator);

                string queryText = LocatorSearchQuery.Current.TextValue;
                bool useFuzzy = UniformGazConfiguration.Current.UseFuzzy;
                // The target text is upper-cased and also written back onto the configured locator
                // entry, which changes that entry for later searches.
                string target = TargetSelect.Current.TextValue.ToUpper();
                locator.Target = target;
                LocatorPopupForm form = new LocatorPopupForm();

                // Get the value for the spatial reference for ArcMapp
                int spatialReference = -1;
                // Getting the map's factory code fails when there is no focus map or it has no
                // spatial reference. The value -1 then goes to the form.
                try
                {
                    IMxDocument doc = ((IMxDocument)(ArcMap.Application.Document));
                    IMap map = doc.FocusMap;
                    spatialReference = map.SpatialReference.FactoryCode;

                }
                catch (Exception)
                {
                    spatialReference = -1;
                }

                // Open the form to start search
                form.Setup(target, queryText, locat, useFuzzy, target, spatialReference);
                // The dialog is shown only when Setup produced neither a record nor a failure
                // reason. Otherwise the DialogResult that Setup left on the form decides which
                // branch runs below.
                if (form.FoundRecord == null && form.FailReason == MatchResultCodes.NoFailure)
                {
                    form.ShowDialog();
                }

                if (form.DialogResult == DialogResult.OK)
                {
                    // Found a match
                    MatchResult match = form.FoundRecord;
                    // CLear graphics without worrying if there was an error
                    ClearGraphics();

                    // Earlier result graphics were cleared just before this call, so only the
                    // latest match is marked on the map.
                    AddPoint(match);
                }
                else if (form.DialogResult == DialogResult.Abort)
                {
                    // Display no match alert
                    switch (form.FailReason)
                    {
                        // Only the too-vague and no-result failures produce a message. Any other
                        // failure reason with an Abort result ends silently.
                        case MatchResultCodes.NoMatchTooVague:
                            {
                                MessageBox.Show("Query too vague. There were too many possible matches for the specified query.", "Query");
                                break;
                            }
                        case MatchResultCodes.NoMatchNoResult:
                            {
                                MessageBox.Show("No Match. There were no matches for the specified query.", "Query");
                                break;
                            }
                    }
                }
                form = null;
            }
            catch (Exception exc)
            {
                ShowError( exc);
            }
        }

        /// <summary>
        /// Builds a direct-connect locator configuration that loads the plug-in type from the
        /// add-in's Dependencies folder, and passes it the selected entry's service details as an
        /// XML property block.
        /// </summary>
        private ZALLETIA.LocatorHub.Client.Locator CreateLocator(OnlineLocator onlineLocator)
        {
            // construct a locator configuration
            LocatorConfig locatorConfig = new LocatorConfig();

            locatorConfig.LocatorId = "{cf396eda-14fb-438f-bf86-896a980e1e36}";
            locatorConfig.Name = "Gazops Locator";  
            locatorConfig.Description = "";
            locatorConfig.TypeOfConnection = TypeOfLocatorConnection.DirectConnect;
            locatorConfig.PreferredLocatorTarget = "";
            locatorConfig.AssemblyName = "ZALLETIA.LocatorHub.Locator.GazOps.dll";

            // The plug-in folder is found relative to the assembly running this code, not the
            // process working directory.
            string AssemblyFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

            locatorConfig.AssemblyFolder = AssemblyFolder + "\\Dependencies";
            locatorConfig.TypeName = "ZALLETIA.LocatorHub.Locator.GazOps.GazOpsLocator";

            PlugInPropertyConfig config = new PlugInPropertyConfig();
            config.Name = "GazOpsDriver";

            // The placeholders line up with the Format arguments below: 0 is Url, 1 is GazId, 2 is
            // Username and 3 is Password. The password element comes before the username element
            // in the XML, so the indices, not their position, decide which value lands where.
            string xmlpropertystring = "<GAZETTEER><LINKED_SERVICE>TRUE</LINKED_SERVICE><SERVICE_URL>{0}</SERVICE_URL><SERVICE_GAZ_ID>{1}</SERVICE_GAZ_ID><SERVICE_PASSWORD>{3}</SERVICE_PASSWORD><SERVICE_USERNAME>{2}</SERVICE_USERNAME><CAPABILITIES><OPERATIONS_SUPPORT><OPERATION type=\"placename\" coordinates=\"fetch\">True</OPERATION><OPERATION type=\"street\" coordinates=\"returned\">True</OPERATION><OPERATION type=\"postcode\" coordinates=\"returned\">True</OPERATION><OPERATION type=\"address\" coordinates=\"returned\">True</OPERATION><OPERATION type=\"pcodegeocode\" coordinates=\"returned\">True</OPERATION><OPERATION type=\"addressNIgeocode\" coordinates=\"returned\">True</OPERATION></OPERATIONS_SUPPORT><COORDINATE_TYPE precision=\"7\" scale=\"0\" /></CAPABILITIES></GAZETTEER>";
            string xmlproperties = string.Format(xmlpropertystring, onlineLocator.Url, onlineLocator.GazId, onlineLocator.Username, onlineLocator.Password);

            config.Value = xmlproperties;
            locatorConfig.PlugInSpecificProperties.LocatorProperties.Add(config);

            // The cache instance is passed to the locator, and the third argument is null,
            // matching the trailing note.
            return LocatorFactory.OpenLocator(locatorConfig, new DefaultDesktopCache(), null); // no conversion
        }

        /// <summary>
        /// Clear graphics off the ArcMap display
        /// </summary>
        internal void ClearGraphics()
        {
            // Deletes only elements named with the locator element name from the focus map's
            // graphics, so the user's own graphics stay.
            try
            {
                IMxDocument doc = ((IMxDocument)(ArcMap.Application.Document));
                IActiveView activeView = doc.ActiveView;
                // The basic graphics layer is made active so the map's graphics container refers
                // to the layer where AddCallout and PointAndCallout put their elements.
                doc.FocusMap.ActiveGraphicsLayer = doc.FocusMap.BasicGraphicsLayer as ILayer;
                IGraphicsContainer deleteContainer = doc.FocusMap as IGraphicsContainer;
                activeView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, null, null);
                // Reset moves the container's enumerator back to the start before walking it with
                // Next.
                deleteContainer.Reset();

                IElement nextElement = deleteContainer.Next();
                while (nextElement != null)
                {
                    IElementProperties properties = nextElement as IElementProperties;
                    // An element that does not expose IElementProperties would give null here and
                    // throw, which the catch block reports through ShowError.
                    if (properties.Name == LOCATOR_ELEMENT_NAME)
                    {
                        deleteContainer.DeleteElement(nextElement);
                    }
                    nextElement = deleteContainer.Next();
                }
                // Turning the flag off stops the AfterDraw handler from looking for a callout that
                // no longer exists.
                CalloutAdded = false;
            }
            catch (Exception exc)
            {
                ShowError( exc);
            }
        }

        /// <summary>
        /// Add an ArcGIS ArcMap server layer to the amp as a layer
        /// </summary>
        /// <param name="inUserName">Username to log into layer</param>
        /// <param name="inPassword">Password to log into layer</param>
        /// <param name="inName">Name of the name to display in ArcMap</param>
        /// <param name="inMapUrl">URL of the layer</param>
        internal void AddAGSLayer(string inUserName, string inPassword, string inName, string inMapUrl)
        {
            IAGSServerConnectionName2 connectionName = new AGSServerConnectionNameClass();
            string url = inMapUrl.Substring(0, inMapUrl.IndexOf("/REST/SERVICES", StringComparison.CurrentCultureIgnoreCase)) + "/Services";
            string mapRestURL = ReplaceEx(inMapUrl, "/REST/", "/", StringComparison.InvariantCultureIgnoreCase);
            string mapname = "";

            // The group is greedy and case-insensitive, so it captures everything between
            // /REST/SERVICES/ and the last /MAPSERVER. If there is no match, mapname stays empty
            // and no service will match below.
            Regex re = new Regex("^(?i:.*/REST/SERVICES/(?<mapname>.*)/MAPSERVER.*)$");
            Match match = re.Match(inMapUrl);
            if (match.Success)
            {
                mapname = match.Groups["mapname"].Value;
            }

            IPropertySet propertySet = new PropertySetClass();
            propertySet.SetProperty("url", url);
            // Credentials are added only when a username is given. A null username leaves only the
            // URL in the property set.
            if (inUserName != null)
            {
                propertySet.SetProperty("user", inUserName);
                propertySet.SetProperty("password", inPassword);
                propertySet.SetProperty("hideuserproperty", false);
                propertySet.SetProperty("anonymous", false);
            }

            IAGSServerObjectName2 name = new AGSServerObjectNameClass();
            IAGSServerConnectionFactory factory = new AGSServerConnectionFactoryClass();
            // The connection lists every service object on the server, and the loop looks for the
            // one whose name and type match.
            IAGSServerConnection connection = factory.Open(propertySet, 0);

            IAGSEnumServerObjectName enumServerObjectNames = null;
            enumServerObjectNames = connection.ServerObjectNames;

            //get first service name
            IAGSServerObjectName serverObjectName = null;
            serverObjectName = enumServerObjectNames.Next();
            while (serverObjectName != null)
            {
                // The name comparison ignores case, but the type must be exactly MapServer.
                if (serverObjectName.Name.Equals(mapname, StringComparison.InvariantCultureIgnoreCase) && serverObjectName.Type == "MapServer")
                {
                    IMapServerGroupLayer mapLayer = new MapServerLayerClass();

                    //comtype cast from IAGSServerObjectName to IName
                    IName name1 = (IName)serverObjectName;

                    // comtype cast from IMapServerGroupLayer to IDataLayer
                    IDataLayer dataLayer = (IDataLayer)mapLayer;
                    try
                    {
                        dataLayer.Connect(name1);
                    }
                    catch (Exception ex)
                    {
                        // A connect failure is wrapped with a general message and re-thrown. This
                        // method has no catch of its own.
                        throw new Exception("Could not connect to URL", ex);
                    }
                    ILayer layer = (ILayer)mapLayer;
                    layer.Visible = true;
                    layer.Name = inName;
                    ArcMap.Document.AddLayer(layer);

                    // Stops after adding the first matching service. If nothing matches, the
                    // method ends without adding a layer or reporting anything.
                    return;
                }
                serverObjectName = enumServerObjectNames.Next();
            }
        }

        /// <summary>
        /// Replaces every occurrence of pattern using the given comparison, which String.Replace
        /// does not allow here. For example, "a/rest/b" with "/REST/" replaced by "/" under
        /// ignore-case gives "a/b".
        /// </summary>
        private static string ReplaceEx(string original, string pattern, string replacement, StringComparison comparisonType)
        {
            if (original == null)
            {
                return null;
            }

            // A null or empty pattern returns the original, because an empty pattern would match
            // at every position.
            if (string.IsNullOrEmpty(pattern))
            {
                return original;
            }

            int patternLength = pattern.Length;
            int position = -1;
            int previous = 0;
            StringBuilder builder = new StringBuilder();

            while (true)
            {
                // Each search starts one character after the last match position. previous marks
                // where unconsumed text begins.
                position = original.IndexOf(pattern, position + 1, comparisonType);
                if (position < 0)
                {
                    // When no further match is found, the rest of the string after the last match
                    // is appended and the loop ends.
                    builder.Append(original, previous, original.Length - previous);
                    break;
                }

                builder.Append(original, previous, position - previous);
                builder.Append(replacement);
                // Skips past the matched text so it is not copied into the result.
                previous = position + patternLength;
            }

            return builder.ToString();
        }


        /// <summary>
        /// Shows the exception in the add-in's error dialog. Any failure while showing it is
        /// swallowed, so callers can use this inside their own catch blocks without a second
        /// exception escaping.
        /// </summary>
        internal static void ShowError(Exception ex)
        {
            try
            {
                 UniformGazetteerAddin.Dialogs.ErrorForm dlErr = new UniformGazetteerAddin.Dialogs.ErrorForm(ex);
                 dlErr.ShowDialog();
            }
            catch (Exception)
            {
                // somethign bad happend
            }
        }
        #region Map Events
        /// <summary>
        /// Runs after each redraw of the subscribed view. When a callout exists and the view width
        /// or height differs from the recorded extent, the callout text is moved so its offset is
        /// again one thirtieth of the new width. The extent is then recorded for the next
        /// comparison.
        /// </summary>
        private void activeViewEvents_AfterDraw(IDisplay display, esriViewDrawPhase drapwPhase)
        {
            IMxDocument doc = (IMxDocument)ArcMap.Application.Document;
            // Nothing is moved until AddCallout has set both the flag and an extent.
            if (CalloutAdded && CurrentEnvelope != null)
            {
                // check for a change to the envelop
                if (CurrentEnvelope.Width != doc.ActiveView.Extent.Width || CurrentEnvelope.Height != doc.ActiveView.Extent.Height)
                {
                    IGraphicsContainer graphicsContainer = (IGraphicsContainer)doc.FocusMap;
                    graphicsContainer.Reset();

                    IElement element = graphicsContainer.Next();
                    while (element != null)
                    {
                        IElementProperties properties = element as IElementProperties;
                        // The marker shares the same element name, but it is no text element. The
                        // first named text element found is taken as the callout, and the loop stops
                        // after moving it.
                        if (properties != null && properties.Name == LOCATOR_ELEMENT_NAME && element is ITextElement)
                        {
                            // Need to adjust the element to point to the correct position
                            ITextElement textElement = element as ITextElement;
                            IFormattedTextSymbol textSymbol = textElement.Symbol as IFormattedTextSymbol;
                            IBalloonCallout callout = textSymbol.Background as IBalloonCallout;

                            // Create a new point
                            IPoint newPoint = new PointClass();
                            // The anchor point stays fixed at the match, so only the text moves.
                            // For example, zooming from 3000 to 600 units wide shrinks the offset
                            // from 100 to 20 units, keeping it the same distance on screen.
                            newPoint.PutCoords(callout.AnchorPoint.X - (doc.ActiveView.Extent.Width / 30), callout.AnchorPoint.Y + doc.ActiveView.Extent.Width / 30);

                            // Move it to the new position
                            element.Geometry = newPoint;
                            // Have finished
                            break;
                        }
                        element = graphicsContainer.Next();
                    }
                }
            }

            // Set the current envelope
            CurrentEnvelope = doc.ActiveView.Extent;
        }

        #endregion

    }
}
