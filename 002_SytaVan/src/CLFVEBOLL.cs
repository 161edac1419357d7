/*
 * Recomputes a row's ec_quant when its colli or its first two measures change, by overriding three
 * column-update handlers. Each handler reads the row's article code, unit, colli and measures and
 * passes them to CalcolaQtaVetrai. That method rounds the measures, converts one unit through
 * ConvQuantUMP on oCleComm and multiplies the result by colli. Codes D and M skip the calculation;
 * for them only the colli handler acts, copying colli into ec_quant. Conversion messages come back
 * in strErrore and are raised with ThrowRemoteEvent.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;

namespace SytaVan
{
	public class CLFVEBOLL : CLEVEBOLL
	{
		public CLFVEBOLL()
		{
		}

		public override bool AfterColUpdate_CORPO_ec_colli(object sender, DataColumnChangeEventArgs e)
		{
			bool functionReturnValue = default(bool);
			decimal decQuant;
			decQuant = new decimal();
			string strErrore = "";
			try
			{
				// While bInValidazQuant is set the row is left untouched, but the handler still
				// returns true.
				if ( !bInValidazQuant )
				{
					if ( Convert.ToString(e.Row["ec_codart"]) != "" & Convert.ToString(e.Row["ec_unmis"]) != "" )
					{
						// With & binding tighter than |, this reads lNoModifQuantSuColli == 0 |
						// (lNoModifQuantSuColli != 0 & quant == 0), so a set flag only blocks rows
						// whose quantity is already non-zero. The VB-style operators evaluate both
						// sides.
						if ( lNoModifQuantSuColli == 0 | lNoModifQuantSuColli != 0 & decimal.Compare(CLN__STD.NTSCDec(e.Row["ec_quant"]), decimal.Zero) == 0 )
						{
							if ( GetMemDttArti(CLN__STD.NTSCStr(e.Row["ec_codart"])).Rows.Count > 0 )
							{
								// The quantity is recalculated only when bModTCO is off or the
								// article's ar_codtagl is zero.
								if ( !bModTCO | CLN__STD.NTSCInt(GetMemDttArti(CLN__STD.NTSCStr(e.Row["ec_codart"])).Rows[0]["ar_codtagl"]) == 0 )
								{
									if ( Convert.ToString(e.Row["ec_codart"]) == "D" | Convert.ToString(e.Row["ec_codart"]) == "M" )
									{
										e.Row["ec_quant"] = e.Row["ec_colli"];
									}
									else
									{
										if ( CalcolaQtaVetrai(CLN__STD.NTSCStr(e.Row["ec_codart"]), CLN__STD.NTSCStr(e.Row["ec_unmis"]), Convert.ToDouble(CLN__STD.NTSCDec(e.Row["ec_colli"])), Convert.ToDouble(CLN__STD.NTSCDec(e.Row["ec_misura1"])), Convert.ToDouble(CLN__STD.NTSCDec(e.Row["ec_misura2"])), Convert.ToDouble(CLN__STD.NTSCDec(e.Row["ec_misura3"])), ref strErrore, ref decQuant) )
											e.Row["ec_quant"] = decQuant;
										// The message is raised even when CalcolaQtaVetrai
										// returned true, because a failed conversion can still
										// fill strErrore.
										if ( !string.IsNullOrEmpty(strErrore) )
										{
											var arg = new NTSEventArgs("", strErrore);
											base.ThrowRemoteEvent( ref arg);
										}
									}
								}
							}
						}
					}
				}
				functionReturnValue = true;
				return functionReturnValue;
			}
			catch ( Exception ex )
			{
				ProjectData.SetProjectError(ex);
				object objThis = this;
				// Any exception is passed to GestErr, and the handler then returns false.
				CLN__STD.GestErr(ex, ref objThis, "");
				ProjectData.ClearProjectError();
			}
			return functionReturnValue;
		}

		public override bool AfterColUpdate_CORPO_ec_misura1(object sender, DataColumnChangeEventArgs e)
		{
			bool functionReturnValue = default(bool);
			decimal decQuant;
			decQuant = new decimal();
			string strErrore = "";
			try
			{
				// Unlike the colli handler, there is no check for an empty code or unit and no
				// flag guard, and D and M rows keep their quantity.
				if ( Convert.ToString(e.Row["ec_codart"]) != "D" & Convert.ToString(e.Row["ec_codart"]) != "M" )
				{
					if ( CalcolaQtaVetrai(CLN__STD.NTSCStr(e.Row["ec_codart"]), CLN__STD.NTSCStr(e.Row["ec_unmis"]), Convert.ToDouble(CLN__STD.NTSCDec(e.Row["ec_colli"])), Convert.ToDouble(CLN__STD.NTSCDec(e.Row["ec_misura1"])), Convert.ToDouble(CLN__STD.NTSCDec(e.Row["ec_misura2"])), Convert.ToDouble(CLN__STD.NTSCDec(e.Row["ec_misura3"])), ref strErrore, ref decQuant) )
						e.Row["ec_quant"] = decQuant;
					if ( !string.IsNullOrEmpty(strErrore) )
					{
						var arg = new NTSEventArgs("", strErrore);
						base.ThrowRemoteEvent( ref arg);
					}
				}
				functionReturnValue = true;
				return functionReturnValue;
			}
			catch ( Exception ex )
			{
				ProjectData.SetProjectError(ex);
				object objThis = this;
				CLN__STD.GestErr(ex, ref objThis, "");
				ProjectData.ClearProjectError();
			}
			return functionReturnValue;
		}

		public override bool AfterColUpdate_CORPO_ec_misura2(object sender, DataColumnChangeEventArgs e)
		{
			bool functionReturnValue = default(bool);
			decimal decQuant;
			decQuant = new decimal();
			string strErrore = "";
			try
			{
				if ( Convert.ToString(e.Row["ec_codart"]) != "D" & Convert.ToString(e.Row["ec_codart"]) != "M" )
				{
					if ( CalcolaQtaVetrai(CLN__STD.NTSCStr(e.Row["ec_codart"]), CLN__STD.NTSCStr(e.Row["ec_unmis"]), Convert.ToDouble(CLN__STD.NTSCDec(e.Row["ec_colli"])), Convert.ToDouble(CLN__STD.NTSCDec(e.Row["ec_misura1"])), Convert.ToDouble(CLN__STD.NTSCDec(e.Row["ec_misura2"])), Convert.ToDouble(CLN__STD.NTSCDec(e.Row["ec_misura3"])), ref strErrore, ref decQuant) )
						e.Row["ec_quant"] = decQuant;
					if ( !string.IsNullOrEmpty(strErrore) )
					{
						var arg = new NTSEventArgs("", strErrore);
						base.ThrowRemoteEvent( ref arg);
					}
				}
				functionReturnValue = true;
				return functionReturnValue;
			}
			catch ( Exception ex )
			{
				ProjectData.SetProjectError(ex);
				object objThis = this;
				CLN__STD.GestErr(ex, ref objThis, "");
				ProjectData.ClearProjectError();
			}
			return functionReturnValue;
		}

		public bool CalcolaQtaVetrai(string sCodArt, string sUnMis, double dColli, double dMisura1, double dMisura2, double dMisura3, ref string strErrore, ref decimal dQuant)
		{
			bool functionReturnValue = default(bool);
			try
			{
				double dWidth = dMisura1;
				double dHeight = dMisura2;
				// Non-L codes are rounded up to a multiple of 4. For example, 25.3 becomes 26,
				// then 27, then 28.
				dWidth = ArrotondamentoVetrai(dWidth);
				dHeight = ArrotondamentoVetrai(dHeight);
				if ( sCodArt == "L" )
				{
					// For code L the rounded values are discarded, and each measure is only raised
					// to the next whole number, so 25.3 becomes 26.
					dWidth = dMisura1;
					dHeight = dMisura2;
					if ( dWidth - Conversion.Int(dWidth) != 0d )
						dWidth = Conversion.Int(dWidth) + 1;
					if ( dHeight - Conversion.Int(dHeight) != 0d )
						dHeight = Conversion.Int(dHeight) + 1;
				}
				if ( sCodArt != "L" )
				{
					// A floor of 24 applies after rounding, so 10 × 30 becomes 24 × 32.
					if ( dWidth < 24d )
						dWidth = 24;
					if ( dHeight < 24d )
						dHeight = 24;
				}
				bool bFlag = false;
				// One unit is converted here. If this conversion succeeds, X1, X2 and X3 get a
				// minimum area. The dQuant it yields is replaced by the conversion below.
				if ( ((CLELBMENU) base.oCleComm).ConvQuantUMP(strDittaCorrente, sCodArt, sUnMis, decimal.One, CLN__STD.NTSCDec(dWidth), CLN__STD.NTSCDec(dHeight), CLN__STD.NTSCDec(dMisura3), ref dQuant, ref bFlag, ref strErrore, 2, ".", ".", decimal.MinusOne, ".", decimal.MinusOne, ".", ".") )
				{
					switch ( sCodArt )
					{
						case "X1":
							{
								// The area is width × height / 10000. A piece under the threshold
								// is replaced by one whose area equals it: 10 × 60 gives 0.06, 100
								// × 30 gives 0.3 and 100 × 50 gives 0.5.
								if ( dWidth * dHeight / 10000 < 0.06 )
								{
									dWidth = 10;
									dHeight = 60;
								}
								break;
							}
						case "X2":
							{
								if ( dWidth * dHeight / 10000 < 0.3 )
								{
									dWidth = 100;
									dHeight = 30;
								}
								break;
							}
						case "X3":
							{
								if ( dWidth * dHeight / 10000 < 0.5 )
								{
									dWidth = 100;
									dHeight = 50;
								}
								break;
							}
						default:
							{
								break;
							}
					}
				}
				if ( sCodArt == "L" )
				{
					bFlag = false;
					if ( ((CLELBMENU) base.oCleComm).ConvQuantUMP(strDittaCorrente, sCodArt, sUnMis, decimal.One, CLN__STD.NTSCDec(dWidth), CLN__STD.NTSCDec(dHeight), CLN__STD.NTSCDec(dMisura3), ref dQuant, ref bFlag, ref strErrore, 2, ".", ".", decimal.MinusOne, ".", decimal.MinusOne, ".", ".") )
						dQuant = decimal.Multiply(dQuant, CLN__STD.NTSCDec(dColli));
					else
						dQuant = default(decimal);
				}
				else
				{
					bFlag = false;
					// The per-unit quantity is multiplied by colli. For example, 0.12 per unit
					// with 5 colli gives 0.6. If the conversion fails, the quantity becomes 0.
					if ( ((CLELBMENU) base.oCleComm).ConvQuantUMP(strDittaCorrente, sCodArt, sUnMis, decimal.One, CLN__STD.NTSCDec(dWidth), CLN__STD.NTSCDec(dHeight), CLN__STD.NTSCDec(dMisura3), ref dQuant, ref bFlag, ref strErrore, 2, ".", ".", decimal.MinusOne, ".", decimal.MinusOne, ".", ".") )
						dQuant = decimal.Multiply(dQuant, CLN__STD.NTSCDec(dColli));
					else
						dQuant = default(decimal);
				}
				// The method reports success even when the conversion failed; only an exception
				// makes it return false.
				functionReturnValue = true;
			}
			catch ( Exception ex )
			{
				ProjectData.SetProjectError(ex);
				// The fixed prefix is put in front of whatever strErrore already held, so callers
				// raise it as the message.
				strErrore = "ATTENZIONE!!! Errore su funzione personalizzata CalcolaQtaVetrai componente BFVEBOLL, contattare assistenza tecnica, codice e descrizione errore: " + strErrore;
				functionReturnValue = false;
				ProjectData.ClearProjectError();
			}
			return functionReturnValue;
		}

		public double ArrotondamentoVetrai(double Numero)
		{
			double i = 0;
			// A fractional value is first raised to the next whole number, so 25.3 becomes 26.
			if ( Numero > Conversion.Int(Numero) )
				Numero = Conversion.Int(Numero) + 1;
			// Starting from a whole number, at most three increments reach a multiple of 4. The
			// counter allows four passes, so the loop always stops on one.
			i = 1;
			do
			{
				if ( Numero % 4 == 0 )
					break;
				Numero += 1;
				i += 1;
			}
			while ( i <= 4 );
			return Numero;
		}
	}
}
