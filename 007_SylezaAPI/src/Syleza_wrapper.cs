/*
 * Gives callers static entry points into a job, grouped into job, search, profile, weld and bolt
 * classes. Every such method passes its arguments unchanged to q3_dll_Interop and returns that
 * call's result. The one exception is GetProfileGeometricDoubleData, which joins two interop lists
 * into one. None of these classes keeps any state of its own, so whatever a call depends on is
 * held behind q3_dll_Interop. Search_JobLayer returns lists of ints, the same type the profile,
 * weld and bolt calls take as their identifying first argument. FabricationCSG and Point3D are
 * plain data holders with public members.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Syleza;

namespace Syleza_API
{
	/// <summary>
	/// Every method here is static, so creating an instance gives no access to anything extra.
	/// </summary>
	public class Bolt_FuncionalityLayer
	{
		public Bolt_FuncionalityLayer()
		{
		}

		public static List<string> GetBoltStringData( int Identnumber , int IndexCst )
		{
			return ( q3_dll_Interop.GetBoltStringData ( Identnumber , IndexCst ) );
		}

		public static List<int> GetBoltIntegerData( int Identnumber , int IndexCst )
		{
			return ( q3_dll_Interop.GetBoltIntegerData ( Identnumber , IndexCst ) );
		}

		public static List<double> GetBoltDoubleData( int Identnumber , int IndexCst )
		{
			return ( q3_dll_Interop.GetBoltDoubleData ( Identnumber , IndexCst ) );
		}

		public static List<double> GetBoltCos( int Identnumber )
		{
			return ( q3_dll_Interop.GetBoltCos ( Identnumber ) );
		}

		public static List<double> GetBoltPoints( int Identnumber )
		{
			return ( q3_dll_Interop.GetBoltPoints ( Identnumber ) );
		}

		public static List<int> GetBoltPartners( int Identnumber )
		{
			return ( q3_dll_Interop.GetBoltPartners ( Identnumber ) );
		}

		public static string GetStringAttByIndex( int Identnumber , int Index )
		{
			return ( q3_dll_Interop.GetStringAttByIndex ( Identnumber , Index ) );
		}

		/// <summary>
		/// The value comes back boxed as ValueType, so the caller must cast it to the exact value
		/// type the interop call produced. A cast to any other type throws InvalidCastException.
		/// </summary>
		public static ValueType GetIntegerAttByIndex( int Identnumber , int Index )
		{
			return ( q3_dll_Interop.GetIntegerAttByIndex ( Identnumber , Index ) );
		}

		public static ValueType GetDoubleAttByIndex( int Identnumber , int Index )
		{
			return ( q3_dll_Interop.GetDoubleAttByIndex ( Identnumber , Index ) );
		}
	}

	/// <summary>
	/// A settable data holder whose members are all public properties, with no checks on the values
	/// stored in them.
	/// </summary>
	public class FabricationCSG
	{
		public int m_csgtype { get; set; }
		public int m_side { get; set; }
		public int m_lpos { get; set; }
		public int m_ind { get; set; }
		public double m_extrLen { get; set; }
		public bool m_plane_exist { get; set; }
		public ValueType[] m_plane { get; set; }
		public bool m_cspnts_exist { get; set; }
		public ValueType[] m_cspnts { get; set; }

		/// <summary>
		/// Leaves m_ind at 0 and leaves both m_plane and m_cspnts null. The two false flags match
		/// that empty state, but nothing here keeps them in step: assigning an array does not set
		/// its flag. Callers must set each flag alongside its array.
		/// </summary>
		public FabricationCSG()
		{
			m_csgtype = 0;
			m_side = 0;
			m_lpos = 0;
			m_plane_exist = false;
			m_cspnts_exist = false;
			m_extrLen = 0;
		}
	}

	/// <summary>
	/// Static job-level calls. StartSyleza comes first, then JobOpening; the other calls here act on
	/// the job that is open.
	/// </summary>
	public class JobFuncionalityLayer
	{
		public JobFuncionalityLayer()
		{
		}

		public static int StartSyleza( string Products , string Parameter )
		{
			return q3_dll_Interop.StartSyleza( Products, Parameter );
		}

		/// <summary>
		/// The U1 attribute marshals newjob as a one-byte boolean only when this method is itself
		/// called through interop. A direct managed call passes the bool unchanged.
		/// </summary>
		public static int JobOpening( string Location , [MarshalAs(UnmanagedType.U1)] bool newjob , string Parameter )
		{
			return q3_dll_Interop.OpenJob( Location, newjob, Parameter );
		}

		/// <summary>
		/// The return value is likewise marshalled as a one-byte boolean when this method is called
		/// through interop.
		/// </summary>
		[return: MarshalAs(UnmanagedType.U1)]
		public static bool JobClosing( int q3pid )
		{
			return (
				q3_dll_Interop.q3_dll_interop_CloseJobAPI(q3pid));
		}

		public static void SetJobProperty( int index , string Value )
		{
			q3_dll_Interop.SetJobProperty( index, Value );
		}

		public static List<string> GetJobProperties()
		{
			return q3_dll_Interop.GetJobProperties();
		}

		public static void SetJobProperties( int cstnr , int csttp )
		{
			q3_dll_Interop.SetJobProperties(cstnr,csttp);
		}

		public static List<string> GetPhaseProperties( int PhaseNumber , int CstOrKey )
		{
			return q3_dll_Interop.GetPhaseProperties(PhaseNumber,CstOrKey);
		}

		public static void SetPhaseProperties( int PhaseNumber , int cstnr , int csttp )
		{
			q3_dll_Interop.SetPhaseProperties(PhaseNumber,cstnr,csttp);
		}

		public static void SetPhaseProperty( int Phasenumber , int index , string Value )
		{
			q3_dll_Interop.SetPhaseProperty( Phasenumber, index, Value );
		}

		public static List<int> GetPhaseNumbers()
		{
			return (
				q3_dll_Interop.GetPhaseNumbers());
		}

		/// <summary>
		/// Returns the count from GetNumberofBeamsinJob, so it counts beams in the open job.
		/// </summary>
		public static int NumberofProfile()
		{
			return (
				q3_dll_Interop.GetNumberofBeamsinJob());
		}

		public static int NumberofBolts()
		{
			return (
				q3_dll_Interop.GetNumberofBoltsinJob());
		}
	}

	public class Profile_FuncionalityLayer
	{
		public Profile_FuncionalityLayer()
		{
		}

		public static List<int> GetProfileIntegerData( int Identnumber , int IndexCst )
		{
			return q3_dll_Interop.GetProfileIntegerData(Identnumber,IndexCst);
		}

		public static ValueType GetProfileIntegerDataCst( int Identnumber )
		{
			return q3_dll_Interop.GetProfileIntegerDataCst(Identnumber);
		}

		public static List<string> GetProfileStringData( int Identnumber , int IndexCst )
		{
			return q3_dll_Interop.GetProfileStringData(Identnumber,IndexCst);
		}

		public static List<double> GetProfileDoubleData( int Identnumber , int IndexCst )
		{
			return q3_dll_Interop.GetProfileDoubleData(Identnumber,IndexCst);
		}

		public static List<int> GetProfileGeometricIntData( int Identnumber )
		{
			return q3_dll_Interop.GetProfileGeometricIntValue(Identnumber);
		}

		/// <summary>
		/// Merges two interop results into one list by appending the second to the end of the
		/// first, which changes the list the first call returned. For example, if the first call
		/// returns 2 values and the second returns 3, the result has 5 values, and the values from
		/// GetProfileCenterofGravity sit at indices 2 to 4. A null first list makes AddRange throw
		/// NullReferenceException. A null second list makes it throw ArgumentNullException.
		/// </summary>
		public static List<double> GetProfileGeometricDoubleData( int Identnumber )
		{
			List<double> volumeAndSurface = q3_dll_Interop.GetProfileVolumeandSurface(Identnumber);
			List<double> centerOfGravity = q3_dll_Interop.GetProfileCenterofGravity(Identnumber);
			volumeAndSurface.AddRange(centerOfGravity);
			return
				volumeAndSurface
			;
		}

		/// <summary>
		/// The gp flag is passed through as is, and is marshalled as one byte only when this method
		/// is called through interop.
		/// </summary>
		public static List<double> GetProfileCos( int Identnumber , int view , [MarshalAs(UnmanagedType.U1)] bool gp )
		{
			return (
				q3_dll_Interop.GetProfileCos(Identnumber,view,gp));
		}

		/// <summary>
		/// Makes the same interop call with the same arguments as the matching methods in the bolt
		/// and weld classes. The result therefore depends only on Identnumber and Index, not on
		/// which class is used.
		/// </summary>
		public static ValueType GetIntegerAttByIndex( int Identnumber , int Index )
		{
			return (
				q3_dll_Interop.GetIntegerAttByIndex(Identnumber,Index));
		}

		public static string GetStringAttByIndex( int Identnumber , int Index )
		{
			return (
				q3_dll_Interop.GetStringAttByIndex(Identnumber,Index));
		}

		public static ValueType GetDoubleAttByIndex( int Identnumber , int Index )
		{
			return (
				q3_dll_Interop.GetDoubleAttByIndex(Identnumber,Index));
		}

		public static List<double> GetProfileCrossSections( int Identnumber )
		{
			return q3_dll_Interop.GetProfileCrossSections(Identnumber);
		}

		public static List<double> GetPlateContour( int Identnumber )
		{
			return (
				q3_dll_Interop.GetPlateContour(Identnumber));
		}

		public static ValueType GetProfileEndCuts( int Identnumber )
		{
			return (
				q3_dll_Interop.GetProfileEndCuts(Identnumber));
		}

		public static ValueType GetProfileCutOuts( int Identnumber )
		{
			return (
				q3_dll_Interop.GetProfileCutOuts(Identnumber));
		}

		public static ValueType IsSweptAnd1SegmentEtl( int Identnumber )
		{
			return (
				q3_dll_Interop.IsSweptAnd1SegmentEtl(Identnumber));
		}

		/// <summary>
		/// Returns nothing. Whatever this call produces comes from q3_dll_Interop.Get3DWukFile
		/// acting on the wukfile path.
		/// </summary>
		public static void Get3DWukFile( int IdentOrCst , string wukfile )
		{
			q3_dll_Interop.Get3DWukFile(IdentOrCst, wukfile);
		}

		/// <summary>
		/// Passes all seven integer arguments straight through, in order. The boxed result must be
		/// unboxed by the caller to the exact type the interop call produced.
		/// </summary>
		public static ValueType CreateElm3D( int Elm3DType , int CstIntData , int CstDblData , int CstTxtData , int CstPlane , int CstPoints , int CstIdents )
		{
			return (
				q3_dll_Interop.CreateElm3D(Elm3DType,CstIntData,CstDblData,CstTxtData,CstPlane,CstPoints,CstIdents));
		}
	}

	public class Search_JobLayer
	{
		public Search_JobLayer()
		{
		}

		/// <summary>
		/// Each method returns the interop call's list of ints as is, with no filtering or copying.
		/// </summary>
		public static List<int> GetAllBeams( int phasenumber )
		{
			return q3_dll_Interop.GetAllBeams(phasenumber);
		}

		public static List<int> GetAllWelds( int phasenumber )
		{
			return q3_dll_Interop.GetAllWelds(phasenumber);
		}

		public static List<int> GetAllBolts( int phasenumber )
		{
			return q3_dll_Interop.GetAllBolts(phasenumber);
		}

		public static List<int> GetWeldsOfBeam( int IdentNumber )
		{
			return q3_dll_Interop.GetWeldsOfBeam(IdentNumber);
		}

		public static List<int> GetBoltsOfBeam( int IdentNumber )
		{
			return q3_dll_Interop.GetBoltsOfBeam(IdentNumber);
		}
	}

	public class Weld_FuncionalityLayer
	{
		public Weld_FuncionalityLayer()
		{
		}

		public static List<int> GetWeldIntegerData( int Identnumber , int IndexCst )
		{
			return q3_dll_Interop.GetWeldIntegerData(Identnumber,IndexCst);
		}

		public static List<string> GetWeldStringData( int Identnumber , int IndexCst )
		{
			return q3_dll_Interop.GetWeldStringData(Identnumber,IndexCst);
		}

		public static List<double> GetWeldDoubleData( int Identnumber , int cst )
		{
			return q3_dll_Interop.GetWeldDoubleData(Identnumber,cst);
		}

		/// <summary>
		/// Makes the same interop call as the profile and bolt versions, so the three are
		/// interchangeable for a given Identnumber and Index.
		/// </summary>
		public static ValueType GetIntegerAttByIndex( int Identnumber , int Index )
		{
			return (
				q3_dll_Interop.GetIntegerAttByIndex(Identnumber,Index));
		}

		public static string GetStringAttByIndex( int Identnumber , int Index )
		{
			return q3_dll_Interop.GetStringAttByIndex(Identnumber,Index);
		}

		public static ValueType GetDoubleAttByIndex( int Identnumber , int Index )
		{
			return (
				q3_dll_Interop.GetDoubleAttByIndex(Identnumber,Index));
		}

		public static List<int> GetWeldPartners( int Identnumber )
		{
			return q3_dll_Interop.GetWeldPartners(Identnumber);
		}

		public static List<double> GetWeldPolygon( int Identnumber )
		{
			return (
				q3_dll_Interop.GetWeldPolygon(Identnumber));
		}

		public static List<double> GetWeldCos( int Identnumber )
		{
			return (
				q3_dll_Interop.GetWeldCos(Identnumber));
		}
	}
}

/// <summary>
/// x, y and z are instance fields, so every Point3D instance holds its own set of coordinates.
/// Each constructor call sets only the values of the instance it creates.
/// </summary>
public class Point3D
{
	public double x;
	public double y;
	public double z;

	/// <summary>
	/// Sets the coordinates belonging only to this instance.
	/// </summary>
	public Point3D( double _x , double _y , double _z )
	{
		x=_x;
		y=_y;
		z=_z;
	}

	/// <summary>
	/// Leaves x, y and z at their default value of 0.0.
	/// </summary>
	public Point3D()
	{
	}

	static Point3D()
	{
	}
}
