/*
 * Defines an AutoCAD command that draws a run of labeled grid lines. It asks once for a starting
 * label (an integer or one capital letter), an extension length, a label circle radius, a text
 * height, and which ends get labels, and stores each answer in a static field. It then loops: the
 * user picks a first point, and GridLineJig drags out the second. When the drag is accepted, one
 * transaction commits the line to model space, extends it at both ends, and places a circle with
 * centered text beyond each labeled end. After each line the label advances (a number adds one, a
 * letter moves to the next and wraps Z to A), until a point prompt or drag is cancelled.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using System;

namespace GridLine
{
	public class GridLineCommands
	{
		//Alphabet
		public enum Labels
		{
			A,
			B,
			C,
			D,
			E,
			F,
			G,
			H,
			I,
			J,
			K,
			L,
			M,
			N,
			O,
			P,
			Q,
			R,
			S,
			T,
			U,
			V,
			W,
			X,
			Y, 
			Z
		}

		/// <summary>
		/// Index of the current letter label inside Labels. It is set only when the label is a
		/// letter and is used only in the letter branch of the label advance.
		/// </summary>
		public static int lblIndex;
		/// <summary>
		/// Receives the parsed value whenever a label is tested as an integer, both at input and at
		/// each advance.
		/// </summary>
		public static int numLbl;
		/// <summary>
		/// Distance each end of the picked line is pushed outward before the label circle is
		/// placed.
		/// </summary>
		public static int exLenght;
		public static int crclRadius;
		public static int lblTextHigh;
		public static string gridLabel;
		public static string lblChosen;
		public static string addLabelTo;

		[CommandMethod("GridLine")]
		public static void GridLine()
		{
			Editor ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
			Database db = HostApplicationServices.WorkingDatabase;
			try
			{
				try
				{
					// Repeats the label prompt until the input either parses as an Int32 or
					// exactly matches a Labels name. The name match is case-sensitive, so "a" is
					// rejected. Cancelling ends the command.
					while (true)
					{
						PromptStringOptions pstrOpt = new PromptStringOptions("\nEnter Capital Letter or Number for Label of Grid Line: ");
						pstrOpt.DefaultValue = "A";
						pstrOpt.AllowSpaces = false;
						pstrOpt.UseDefaultValue = true;
						PromptResult rslt = ed.GetString(pstrOpt);
						if (rslt.Status != PromptStatus.OK) return;
						else
						{
							lblChosen = rslt.StringResult;
							// The number check runs first, so digit strings never reach the enum
							// check. "-3" is accepted as a number. A value too big for Int32, such
							// as "99999999999", fails both checks and is reported invalid.
							if (Int32.TryParse(lblChosen,out numLbl))
							{
								gridLabel = lblChosen;
								break;
							}
							else
							{
								if (Enum.IsDefined(typeof(Labels), lblChosen))
								{
									lblIndex = (int)Enum.Parse(typeof(Labels), lblChosen);
									gridLabel = lblChosen;
									break;
								}
								else ed.WriteMessage("Entered Value is Invalid. ");

							}
						}
					}

					// All three integer prompts refuse negative, zero and empty replies. Any
					// status other than OK returns from the command, and the finally block still
					// runs.
					PromptIntegerOptions inrOpt1 = new PromptIntegerOptions("\nEnter Grid Line Extension Length: ");
					inrOpt1.DefaultValue = 250;
					inrOpt1.AllowNegative = false;
					inrOpt1.AllowZero = false;
					inrOpt1.AllowNone = false;
					PromptIntegerResult rslt1 = ed.GetInteger(inrOpt1);
					if (rslt1.Status != PromptStatus.OK) return;
					else exLenght = rslt1.Value;

					PromptIntegerOptions inrOpt2 = new PromptIntegerOptions("\nEnter Grid Label Frame Radius: ");
					inrOpt2.DefaultValue = 35;
					inrOpt2.AllowNegative = false;
					inrOpt2.AllowZero = false;
					inrOpt2.AllowNone = false;
					PromptIntegerResult rslt2 = ed.GetInteger(inrOpt2);
					if (rslt2.Status != PromptStatus.OK) return;
					else crclRadius = rslt2.Value;

					PromptIntegerOptions inrOpt3 = new PromptIntegerOptions("\nEnter Grid Label High: ");
					inrOpt3.DefaultValue = 35;
					inrOpt3.AllowNegative = false;
					inrOpt3.AllowZero = false;
					inrOpt3.AllowNone = false;
					PromptIntegerResult rslt3 = ed.GetInteger(inrOpt3);
					if (rslt3.Status != PromptStatus.OK) return;
					else lblTextHigh = rslt3.Value;

					// The result is one of these three keyword names, and it is compared by exact
					// string further down.
					PromptKeywordOptions kywdOpt = new PromptKeywordOptions("\nAdd Label to: ");
					kywdOpt.AppendKeywordsToMessage = true;
					kywdOpt.Keywords.Add("Start");
					kywdOpt.Keywords.Add("End");
					kywdOpt.Keywords.Add("Both");
					kywdOpt.Keywords.Default = "Both";
					kywdOpt.AllowNone = false;

					PromptResult rslt4 = ed.GetKeywords(kywdOpt);
					if (rslt4.Status != PromptStatus.OK) return;
					else addLabelTo = rslt4.StringResult;


					// Each pass draws one grid line. The loop only ends by a return on a cancelled
					// first point, a cancelled drag, or an exception.
					while (true)
					{
						PromptPointResult rslt5 = ed.GetPoint("\nSpecify First Point (or Esc for Cancel): ");

						if (rslt5.Status != PromptStatus.OK) return;
						else
						{
							// GetPoint returns UCS coordinates, and the Line stores world
							// coordinates, so the point is transformed before use.
							Point3d startPoint = rslt5.Value.TransformBy(ed.CurrentUserCoordinateSystem);
							// Starts as a zero-length line at the picked point. The jig moves its
							// end point, so after the drag ln holds both picked points.
							Line ln = new Line(startPoint, startPoint);
							GridLineJig grdln = new GridLineJig(ln);

							PromptResult rslt6 = ed.Drag(grdln);

							if (rslt6.Status == PromptStatus.OK)
							{
								// The line is appended only after the drag returns OK. Otherwise
								// it never enters the database and is disposed below.
								using (Transaction tr = db.TransactionManager.StartTransaction())
								{
									BlockTable blockTable = (BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead);
									BlockTableRecord modelSpace = (BlockTableRecord)tr.GetObject(blockTable[BlockTableRecord.ModelSpace], OpenMode.ForWrite);

									modelSpace.AppendEntity(ln);
									tr.AddNewlyCreatedDBObject(ln, true);

									double eLnX;
									double eLnY;
									double eLnZ = ln.StartPoint.Z;
									double eLnXe;
									double eLnYe;
									double eLnZe = ln.EndPoint.Z;

									double circlX;
									double circlY;
									double circlZ = ln.StartPoint.Z;
									double circlXe;
									double circlYE;
									double circlZe = ln.EndPoint.Z;

									Point3d tPointStart;
									Point3d tPointEnd;
									Circle circleStart;
									Circle circleEnd;
									DBText textStart;
									DBText textEnd;

									// Line.Angle is the direction from start to end in the XY
									// plane. The constant cases catch exact axis directions, such
									// as lines drawn with ortho on, and every other angle goes to
									// default. Each branch moves the start back and the end
									// forward along the line by exLenght, then places each circle
									// centre one radius further out, so the circle passes through
									// the extended end.
									switch (ln.Angle)
									{
										case 0:
											eLnX = ln.StartPoint.X - exLenght;
											eLnY = ln.StartPoint.Y;
											eLnXe = ln.EndPoint.X + exLenght;
											eLnYe = ln.EndPoint.Y;

											circlX = eLnX - crclRadius;
											circlY = eLnY;
											circlXe = eLnXe + crclRadius;
											circlYE = eLnYe;

											break;
										case Math.PI:
											eLnX = ln.StartPoint.X + exLenght;
											eLnY = ln.StartPoint.Y;
											eLnXe = ln.EndPoint.X - exLenght;
											eLnYe = ln.EndPoint.Y;

											circlX = eLnX + crclRadius;
											circlY = eLnY;
											circlXe = eLnXe - crclRadius;
											circlYE = eLnYe;

											break;
										case Math.PI / 2:
											eLnX = ln.StartPoint.X;
											eLnY = ln.StartPoint.Y - exLenght;
											eLnXe = ln.EndPoint.X;
											eLnYe = ln.EndPoint.Y + exLenght;

											circlX = eLnX;
											circlY = eLnY - crclRadius;
											circlXe = eLnXe;
											circlYE = eLnYe + crclRadius;

											break;
										case 3 * Math.PI / 2:
											eLnX = ln.StartPoint.X;
											eLnY = ln.StartPoint.Y + exLenght;
											eLnXe = ln.EndPoint.X;
											eLnYe = ln.EndPoint.Y - exLenght;

											circlX = eLnX;
											circlY = eLnY + crclRadius;
											circlXe = eLnXe;
											circlYE = eLnYe - crclRadius;

											break;
										default:
											// Each quadrant branch reduces the angle to an acute
											// reference angle and chooses signs so the offsets
											// point along the line. For example, in the second
											// quadrant, 135 degrees gives angle π/4, which moves
											// the start by +x and −y.
											if (ln.Angle > Math.PI / 2 && ln.Angle < Math.PI)
											{
												double angle = Math.PI - ln.Angle;
												eLnX = ln.StartPoint.X + Math.Cos(angle) * exLenght;
												eLnY = ln.StartPoint.Y - Math.Sin(angle) * exLenght;
												eLnXe = ln.EndPoint.X - Math.Cos(angle) * exLenght;
												eLnYe = ln.EndPoint.Y + Math.Sin(angle) * exLenght;

												circlX = eLnX + Math.Cos(angle) * crclRadius;
												circlY = eLnY - Math.Sin(angle) * crclRadius;
												circlXe = eLnXe - Math.Cos(angle) * crclRadius;
												circlYE = eLnYe + Math.Sin(angle) * crclRadius;
											}
											else if (ln.Angle > Math.PI && ln.Angle < 3 * Math.PI / 2)
											{
												double angle = ln.Angle - Math.PI;
												eLnX = ln.StartPoint.X + Math.Cos(angle) * exLenght;
												eLnY = ln.StartPoint.Y + Math.Sin(angle) * exLenght;
												eLnXe = ln.EndPoint.X - Math.Cos(angle) * exLenght;
												eLnYe = ln.EndPoint.Y - Math.Sin(angle) * exLenght;

												circlX = eLnX + Math.Cos(angle) * crclRadius;
												circlY = eLnY + Math.Sin(angle) * crclRadius;
												circlXe = eLnXe - Math.Cos(angle) * crclRadius;
												circlYE = eLnYe - Math.Sin(angle) * crclRadius;
											}
											else if (ln.Angle > 3 * Math.PI / 2 && ln.Angle < 2 * Math.PI)
											{
												double angle = 2 * Math.PI - ln.Angle;
												eLnX = ln.StartPoint.X - Math.Cos(angle) * exLenght;
												eLnY = ln.StartPoint.Y + Math.Sin(angle) * exLenght;
												eLnXe = ln.EndPoint.X + Math.Cos(angle) * exLenght;
												eLnYe = ln.EndPoint.Y - Math.Sin(angle) * exLenght;

												circlX = eLnX - Math.Cos(angle) * crclRadius;
												circlY = eLnY + Math.Sin(angle) * crclRadius;
												circlXe = eLnXe + Math.Cos(angle) * crclRadius;
												circlYE = eLnYe - Math.Sin(angle) * crclRadius;
											}
											else
											{
												double angle = ln.Angle;
												eLnX = ln.StartPoint.X - Math.Cos(angle) * exLenght;
												eLnY = ln.StartPoint.Y - Math.Sin(angle) * exLenght;
												eLnXe = ln.EndPoint.X + Math.Cos(angle) * exLenght;
												eLnYe = ln.EndPoint.Y + Math.Sin(angle) * exLenght;

												circlX = eLnX - Math.Cos(angle) * crclRadius;
												circlY = eLnY - Math.Sin(angle) * crclRadius;
												circlXe = eLnXe + Math.Cos(angle) * crclRadius;
												circlYE = eLnYe + Math.Sin(angle) * crclRadius;
											}
											break;
									}

									// true extends from the start point and false from the end
									// point. The Z values come from the original ends.
									ln.Extend(true, new Point3d(eLnX, eLnY, eLnZ));
									ln.Extend(false, new Point3d(eLnXe, eLnYe, eLnZe));
									tPointStart = new Point3d(circlX, circlY, circlZ);
									tPointEnd = new Point3d(circlXe, circlYE, circlZe);

									// The circles lie in the XY plane. Setting the continuous
									// linetype directly keeps the frames solid whatever linetype
									// they would otherwise inherit.
									circleStart = new Circle(tPointStart, Vector3d.ZAxis, crclRadius);
									circleEnd = new Circle(tPointEnd, Vector3d.ZAxis, crclRadius);
									circleStart.LinetypeId = db.ContinuousLinetype;
									circleEnd.LinetypeId = db.ContinuousLinetype;

									// Middle-centre justification with AlignmentPoint at the
									// circle centre puts the label in the middle of its frame.
									// Rotation 0 keeps the text upright whatever the line's angle,
									// and the current text style is used.
									textStart = new DBText();
									textStart.TextString = gridLabel;
									textStart.TextStyleId = db.Textstyle;
									textStart.Height = lblTextHigh;
									textStart.HorizontalMode = TextHorizontalMode.TextCenter;
									textStart.VerticalMode = TextVerticalMode.TextVerticalMid;
									textStart.Rotation = 0;
									textStart.AlignmentPoint = tPointStart;

									textEnd = new DBText();
									textEnd.TextString = gridLabel;
									textEnd.TextStyleId = db.Textstyle;
									textEnd.Height = lblTextHigh;
									textEnd.HorizontalMode = TextHorizontalMode.TextCenter;
									textEnd.VerticalMode = TextVerticalMode.TextVerticalMid;
									textEnd.Rotation = 0;
									textEnd.AlignmentPoint = tPointEnd;

									// Both circles and texts are always built, but only the chosen
									// ends are appended; unappended ones are disposed.
									if (addLabelTo == "Start")
									{
										modelSpace.AppendEntity(circleStart);
										tr.AddNewlyCreatedDBObject(circleStart, true);

										modelSpace.AppendEntity(textStart);
										tr.AddNewlyCreatedDBObject(textStart, true);

										circleEnd.Dispose();
										textEnd.Dispose();
									}
									else if (addLabelTo == "End")
									{
										modelSpace.AppendEntity(circleEnd);
										tr.AddNewlyCreatedDBObject(circleEnd, true);

										modelSpace.AppendEntity(textEnd);
										tr.AddNewlyCreatedDBObject(textEnd, true);

										circleStart.Dispose();
										textStart.Dispose();
									}
									else
									{
										// Reached for "Both" and also for any other keyword
										// string, so all four entities are added.
										modelSpace.AppendEntity(circleStart);
										modelSpace.AppendEntity(circleEnd);
										tr.AddNewlyCreatedDBObject(circleStart, true);
										tr.AddNewlyCreatedDBObject(circleEnd, true);

										modelSpace.AppendEntity(textStart);
										modelSpace.AppendEntity(textEnd);
										tr.AddNewlyCreatedDBObject(textStart, true);
										tr.AddNewlyCreatedDBObject(textEnd, true);
									}

									// Without Commit, disposing the transaction aborts it and none
									// of the entities are added.
									tr.Commit();
								}
							}
							else
							{
								// A cancelled or otherwise failed drag leaves the line outside the
								// database, so it is disposed here and the command ends.
								ln.Dispose();
								return;
							}
						}

						// The next label is worked out from the text of the current label. "9"
						// becomes "10". "007" was kept as typed for the first line and then
						// becomes "8". "C" becomes "D".
						if (Int32.TryParse(gridLabel,out numLbl))
						{
							numLbl++;
							gridLabel = numLbl.ToString();
						}
						else
						{
							lblIndex++;
							// Z is the last member of Labels; wrapping keeps Enum.GetName
							// from returning null.
							if (lblIndex > (int)Labels.Z) lblIndex = 0;
							gridLabel = Enum.GetName(typeof(Labels), lblIndex);
						}

						continue;
					}
				}
				catch (Autodesk.AutoCAD.Runtime.Exception ex)
				{
					Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowAlertDialog("An error has occurred: " + ex);
				}
			}
			finally
			{
				// Runs on every exit, including each early return on a cancelled prompt.
				ed.WriteMessage("\nCreated by Alex Morgan (20.04.2020).");
			}
		}
	}

	/// <summary>
	/// Previews the grid line during the second-point pick. Each Sampler call reads the cursor
	/// point into endPoint, and Update copies it onto the dragged Line so AutoCAD redraws it.
	/// </summary>
	public class GridLineJig : EntityJig
	{
		private Line gridLine;
		/// <summary>
		/// The last point sampled, which is compared against each new sample to skip redundant
		/// redraws.
		/// </summary>
		private Point3d endPoint;

		public GridLineJig(Line line) : base(line)
		{
			gridLine = line;
		}
		protected override SamplerStatus Sampler(JigPrompts prompts)
		{
			JigPromptPointOptions jigOpts = new JigPromptPointOptions("\nSpecify Second Point: ");
			// Drawing from the start point as the base gives a rubber-band preview anchored at the
			// first pick. The ortho flag lets ortho mode snap the line to an axis, which produces
			// the exact angles matched in the command's switch.
			jigOpts.UseBasePoint = true;
			jigOpts.BasePoint = gridLine.StartPoint;
			jigOpts.UserInputControls = UserInputControls.GovernedByOrthoMode | UserInputControls.NullResponseAccepted | UserInputControls.NoNegativeResponseAccepted | UserInputControls.Accept3dCoordinates | UserInputControls.AnyBlankTerminatesInput | UserInputControls.InitialBlankTerminatesInput | UserInputControls.GovernedByUCSDetect | UserInputControls.NoZDirectionOrtho | UserInputControls.UseBasePointElevation;

			PromptPointResult res = prompts.AcquirePoint(jigOpts);

			// Cancel stops the drag. An unchanged point returns NoChange so Update and the redraw
			// are skipped. Any other new point is stored and reported as OK.
			if (res.Status == PromptStatus.Cancel) return SamplerStatus.Cancel;
			else if (res.Value.Equals(endPoint)) return SamplerStatus.NoChange;
			else
			{
				endPoint = res.Value;
				return SamplerStatus.OK;
			}
		}

		/// <summary>
		/// Sets the end point of the jig's entity, which is the same Line passed in. Returning true
		/// tells the jig the entity changed and should be redrawn.
		/// </summary>
		protected override bool Update()
		{
			(base.Entity as Line).EndPoint = endPoint;

			return true;
		}
	}
}
