#region

using System;
using System.Collections.Generic;
using System.Linq;

#endregion

namespace ZALLETIA.LocatorHub.Client
{
	/// <summary>
	/// Class to convert distances between different <see cref="ZALLETIA.LocatorHub.Client.DistanceUnits"/> .
	/// </summary>
	public static class UnitConversion
	{
		private static Dictionary<DistanceUnits, double> _ConversionFactors;

		/// <summary>
		/// Performs the conversion between the specified units.
		/// </summary>
		/// <param name="distanceToConvert">The numeric distance to convert.</param>
		/// <param name="inputUnits">The input <see cref="ZALLETIA.LocatorHub.Client.DistanceUnits"/> of the number to be converted.</param>
		/// <param name="outputUnits">The output <see cref="ZALLETIA.LocatorHub.Client.DistanceUnits"/> to convert the number to.</param>
		/// <remarks>
		/// Note: conversion to and from <see cref="ZALLETIA.LocatorHub.Client.DistanceUnits.Meters"/> when using <see cref="ZALLETIA.LocatorHub.Client.DistanceUnits.DecimalDegrees"/> is an approximation.
		/// </remarks>
		public static double Convert(double distanceToConvert,DistanceUnits inputUnits, DistanceUnits outputUnits)
		{
			// Unchanged when units match or either is Unknown; a unit missing from the table would
			// throw KeyNotFoundException.
			double returnValue = distanceToConvert;

			// Can be conversion to the same unit, and this will result in heaps of noise due to numeric rounding
			// errors so don't do it!
			// And if either unit is set to unknown then no sense in doing a conversion either.
			if (( inputUnits != outputUnits ) && ( inputUnits != DistanceUnits.Unknown ) && ( outputUnits != DistanceUnits.Unknown ))
			{
				// Convert into meters
				double DistanceInMeters = distanceToConvert * ConversionFactors[inputUnits];

				// Convert to output distance
				returnValue = DistanceInMeters / ConversionFactors[outputUnits];
			}

			return returnValue;
		}

		private static Dictionary<DistanceUnits, double> ConversionFactors
		{
			get
			{
				if (_ConversionFactors == null)
				{
					// The table is filled in a local first and assigned only when complete, so no
					// caller reads a half-built dictionary; two threads may each build one, giving
					// equal results.
					Dictionary<DistanceUnits, double> aDictionary = new Dictionary<DistanceUnits, double>();

					// Each factor is metres per one unit, e.g. 1 mile = 1609.344 m, so 1 mile to
					// kilometres gives 1609.344 / 1000 = 1.609344.
					aDictionary.Add(DistanceUnits.Millimeters, 0.001);
					aDictionary.Add(DistanceUnits.Centimeters, 0.01);
					aDictionary.Add(DistanceUnits.Decimeters, 0.1);
					aDictionary.Add(DistanceUnits.Meters, 1.0);
					aDictionary.Add(DistanceUnits.Kilometers, 1000.0);
					// One decimal degree is taken as a fixed 111226 metres whatever the latitude,
					// so degree results are only approximate.
					aDictionary.Add(DistanceUnits.DecimalDegrees, 111226.0);
					aDictionary.Add(DistanceUnits.Inches, 0.0254);
					aDictionary.Add(DistanceUnits.Feet, 0.3048);
					aDictionary.Add(DistanceUnits.Yards, 0.9144);
					aDictionary.Add(DistanceUnits.Miles, 1609.344);
					aDictionary.Add(DistanceUnits.NauticalMiles, 1852.0);
					aDictionary.Add(DistanceUnits.Points, 0.0003528);
					aDictionary.Add(DistanceUnits.Unknown, 1);

					_ConversionFactors = aDictionary;
				}
				return _ConversionFactors;
			}
		}
	}
}
