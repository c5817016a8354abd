using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using daltaRa.Common;

namespace daltaRa.Sampler
{
    /// <summary>
    /// The deck calibration the instrument keeps in EEPROM 0 to 17 (read with "g", written with
    /// "f", in the order of EEPROM.Calibration), and the conversion it describes between deck
    /// positions (mm, as racks and workflows give them) and axis positions (mm, as the instrument
    /// moves):
    /// <code>
    ///   x' = x + XOffset + XGrad·x + X_Coeff·y + (X grad in Z)·h
    ///   y' = y + YOffset + YGrad·y + Y_Coeff·x + (Y grad in Z)·h
    ///   z' = z + ZOffset + x·(ZGradRear + (ZGradFront − ZGradRear)·t) + ZBackToFrontDiff·t
    /// </code>
    /// where t = y / K_MAX_Y runs from the rear (0) to the front (1) of the deck and h = z + f is
    /// the height of the foot. Direction 1 turns deck positions into axis positions, -1 axis
    /// positions into deck positions. While ApplyCalibration is off (for Z also while
    /// ApplyCalibration_Z is off) positions pass unchanged unless the caller forces the conversion.
    /// </summary>
    public class Calibration
    {
        public enum FullCalib
        {
            No,
            Yes
        }

        private const int K_VALUES = 18;
        private static Calibration m_instance;
        private static readonly object m_lock = new object();
        private readonly float[] m_values = new float[K_VALUES];
        private bool m_fInitRead;

        public static Calibration Instance
        {
            get
            {
                lock (m_lock)
                {
                    if (m_instance == null)
                    {
                        m_instance = new Calibration();
                    }
                    return m_instance;
                }
            }
        }

        public bool ApplyCalibration { get; set; } = true;
        public bool ApplyCalibration_Z { get; set; } = true;

        /// <summary>
        /// The axes a calibration covers, one character per axis in the calibration page's order
        /// ("1" calibrates it), as the page sets them before starting.
        /// </summary>
        public string CalibAxes { get; private set; } = "111111";

        public void SetCalibAxis(string axes)
        {
            CalibAxes = axes;
        }
        public bool CalibDataLoaded { get; private set; }

        // The axes a deck calibration run starts with selected: all, as CalibAxes (the page
        // keeps its axis choice hidden).
        public bool Calibrate_XY_Axis { get; set; } = true;
        public bool Calibrate_Z_Axis { get; set; } = true;
        public bool Calibrate_ToolRack_Y { get; set; } = true;
        public bool Calibrate_ToolRack_Z { get; set; } = true;
        public bool Calibrate_Bumper { get; set; } = true;
        public bool Calibrate_Rotate { get; set; } = true;

        public float XOffset { get { return m_values[EEPROM.Calibration.CAL_X_OFFSET]; } set { m_values[EEPROM.Calibration.CAL_X_OFFSET] = value; } }
        public float YOffset { get { return m_values[EEPROM.Calibration.CAL_Y_OFFSET]; } set { m_values[EEPROM.Calibration.CAL_Y_OFFSET] = value; } }
        public float ZOffset { get { return m_values[EEPROM.Calibration.CAL_Z_OFFSET]; } set { m_values[EEPROM.Calibration.CAL_Z_OFFSET] = value; } }
        public float XGrad { get { return m_values[EEPROM.Calibration.CAL_X_GRAD]; } set { m_values[EEPROM.Calibration.CAL_X_GRAD] = value; } }
        public float YGrad { get { return m_values[EEPROM.Calibration.CAL_Y_GRAD]; } set { m_values[EEPROM.Calibration.CAL_Y_GRAD] = value; } }
        public float ZGradRear { get { return m_values[EEPROM.Calibration.CAL_BACK_GRAD]; } set { m_values[EEPROM.Calibration.CAL_BACK_GRAD] = value; } }
        public float ZGradFront { get { return m_values[EEPROM.Calibration.CAL_FRONT_GRAD]; } set { m_values[EEPROM.Calibration.CAL_FRONT_GRAD] = value; } }
        public float ZBackToFrontDiff { get { return m_values[EEPROM.Calibration.CAL_F2B_DIFF]; } set { m_values[EEPROM.Calibration.CAL_F2B_DIFF] = value; } }
        public float X_Coeff { get { return m_values[EEPROM.Calibration.CAL_X_COEFF]; } set { m_values[EEPROM.Calibration.CAL_X_COEFF] = value; } }
        public float Y_Coeff { get { return m_values[EEPROM.Calibration.CAL_Y_COEFF]; } set { m_values[EEPROM.Calibration.CAL_Y_COEFF] = value; } }
        public float ToolRackOffset_Y { get { return m_values[EEPROM.Calibration.CAL_TR_Y]; } set { m_values[EEPROM.Calibration.CAL_TR_Y] = value; } }
        public float ToolRackOffset_Z { get { return m_values[EEPROM.Calibration.CAL_TR_Z]; } set { m_values[EEPROM.Calibration.CAL_TR_Z] = value; } }
        public float Bumper_Offset { get { return m_values[EEPROM.Calibration.CAL_BUMPER_LEAN]; } set { m_values[EEPROM.Calibration.CAL_BUMPER_LEAN] = value; } }
        public float Rotate_Offset { get { return m_values[EEPROM.Calibration.CAL_R_OFFSET]; } set { m_values[EEPROM.Calibration.CAL_R_OFFSET] = value; } }
        public float ToolRackOffset_X { get { return m_values[EEPROM.Calibration.CAL_TR_X]; } set { m_values[EEPROM.Calibration.CAL_TR_X] = value; } }

        /// <summary>
        /// YYMMDD of the last calibration; 0 or less means the instrument was never calibrated.
        /// </summary>
        public float Calib_Date { get { return m_values[EEPROM.Calibration.CAL_DATE]; } set { m_values[EEPROM.Calibration.CAL_DATE] = value; } }

        /// <summary>
        /// The F axis initialisation value (EEPROM K_F_INIT), in µm.
        /// </summary>
        public float F_Init_um { get; private set; }

        public FullCalib FullCalibration
        {
            get { return Calib_Date <= 0 ? FullCalib.Yes : FullCalib.No; }
        }

        /// <summary>
        /// Reads the calibration (and, the first time or when asked, F_Init_um) from the instrument.
        /// A failed read returns FAILED, or with throwOnError throws a SamplerException; without a
        /// connected instrument the result is CommsError. An instrument never calibrated gives
        /// RECALIBRATE.
        /// </summary>
        public CalibLoad LoadCalibData(bool throwOnError = false, bool readFInit = false, bool readCalibration = true)
        {
            if (!daltaRaSampler.Instance.IsConnected)
            {
                return CalibLoad.CommsError;
            }
            try
            {
                if (readCalibration)
                {
                    List<float> values = daltaRaSampler.Instance.CalibrationRead();
                    for (int i = 0; i < K_VALUES && i < values.Count; i++)
                    {
                        m_values[i] = values[i];
                    }
                    CalibDataLoaded = true;
                }
                if (readFInit || !m_fInitRead)
                {
                    F_Init_um = daltaRaSampler.Instance.ReadEEPROM_asFloat(EEPROM.K_F_INIT);
                    m_fInitRead = true;
                }
                return FullCalibration == FullCalib.Yes ? CalibLoad.RECALIBRATE : CalibLoad.SUCCESS;
            }
            catch (Exception ex)
            {
                if (throwOnError)
                {
                    throw new SamplerException(ex.Message);
                }
                return CalibLoad.FAILED;
            }
        }

        /// <summary>
        /// Writes the calibration values to the instrument.
        /// </summary>
        public bool SaveCalibData()
        {
            string data = string.Join(",", m_values.Select(v => v.ToString(CultureInfo.InvariantCulture)));
            SamplerResponse response = daltaRaSampler.Instance.WriteCalibString(data);
            return response != null && response.CompletionCode == CompletionCode.SUCCESS;
        }

        /// <summary>
        /// X converted at the instrument's current Y, Z and F.
        /// </summary>
        public float Cal_X(float x, int direction = -1, bool force = false)
        {
            daltaRaSampler s = daltaRaSampler.Instance;
            return Cal_XYZ(x, s.mm_Y, s.mm_Z, s.mm_F, direction, force, true)[0];
        }

        /// <summary>
        /// Z converted at the instrument's current X, Y and F.
        /// </summary>
        public float Cal_Z(float z, int direction = -1, bool force = false)
        {
            daltaRaSampler s = daltaRaSampler.Instance;
            return Cal_XYZ(s.mm_X, s.mm_Y, z, s.mm_F, direction, force, true)[2];
        }

        /// <summary>
        /// Returns X, Y and Z converted in the given direction; Z only with calibrateZ. The way back
        /// (-1) solves the conversion by a few rounds of correction, ample for its small terms.
        /// </summary>
        public List<float> Cal_XYZ(float x, float y, float z, float f, int direction, bool force, bool calibrateZ)
        {
            if (!ApplyCalibration && !force)
            {
                return new List<float> { x, y, z };
            }
            bool withZ = calibrateZ && (ApplyCalibration_Z || force);
            if (direction >= 0)
            {
                return ToAxis(x, y, z, f, withZ);
            }
            float dx = x, dy = y, dz = z;
            for (int i = 0; i < 4; i++)
            {
                List<float> axis = ToAxis(dx, dy, dz, f, withZ);
                dx += x - axis[0];
                dy += y - axis[1];
                dz += z - axis[2];
            }
            return new List<float> { dx, dy, dz };
        }

        private List<float> ToAxis(float x, float y, float z, float f, bool withZ)
        {
            float h = z + f;
            float t = y / SamplerData.K_MAX_Y;
            float ax = x + XOffset + XGrad * x + X_Coeff * y + m_values[EEPROM.Calibration.CAL_X_GRAD_IN_Z] * h;
            float ay = y + YOffset + YGrad * y + Y_Coeff * x + m_values[EEPROM.Calibration.CAL_Y_GRAD_IN_Z] * h;
            float az = withZ ? z + ZOffset + x * (ZGradRear + (ZGradFront - ZGradRear) * t) + ZBackToFrontDiff * t : z;
            return new List<float> { ax, ay, az };
        }
    }
}
