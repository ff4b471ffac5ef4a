/*
 * Holds one temperature reading from a Cyclops device, with the settings and memory location it
 * came with, and derives from EventArgs so it can be passed as event data. Every property is a
 * plain get and set over its own private field, with no validation, conversion or cross-checks
 * between fields. Unset fields keep their type defaults: zero, false, or null for SlotID.
 */
using System;

namespace CyclopsLogger
{
    public class CyclopsMeasurement : EventArgs
    {
        /// <summary>
        /// Raw number - use comversion table if linearisation needs to be corrected
        /// </summary>
        public double InstantTemp { get { return mInstantTemp; } set { mInstantTemp = value; } }
        private double mInstantTemp;

        public double MeanTemp { get { return mMeanTemp; } set { mMeanTemp = value; } }
        private double mMeanTemp;

        public double MaxTemp { get { return mMaxTemp; } set { mMaxTemp = value; } }
        private double mMaxTemp;

        public double MinTemp { get { return mMinTemp; } set { mMinTemp = value; } }
        private double mMinTemp;

        /// <summary>
        /// Backed by mDateTime, which does not follow the property's name the way the other backing
        /// fields do.
        /// </summary>
        public DateTime MeasurementDateTime {
            get { return mDateTime; }
            set { mDateTime = value; }
        }
        private DateTime mDateTime;

        public float Emissivity { 
            get { return mEmissivity; } 
            set { mEmissivity = value; } 
        }
        private float mEmissivity;

        public float WindowTransmission { 
            get { return mWindowTransmission; }
            set { mWindowTransmission = value; } 
        }
        private float mWindowTransmission;

        /// <summary>
        /// Only a stored flag; nothing here applies WindowTransmission to any temperature value.
        /// </summary>
        public bool WindowTransmissionEnabled {
            get { return mWindowTransmissionEnabled; }
            set { mWindowTransmissionEnabled = value; }
        }
        private bool mWindowTransmissionEnabled;

        public string SlotID { 
            get { return mSlotID; }
            set { mSlotID = value; } 
        }
        private string mSlotID;

        /// <summary>
        /// Memory space and slot number are independent ints, and neither is checked against any
        /// device range.
        /// </summary>
        public int CyclopsMemorySpace { 
            get { return mCyclopsMemorySpace; }
            set { mCyclopsMemorySpace = value; } 
        }
        private int mCyclopsMemorySpace;

        public int CyclopsMemorySlotNumber { 
            get { return mCyclopsMemorySlotNumber; }
            set { mCyclopsMemorySlotNumber = value; } 
        }
        private int mCyclopsMemorySlotNumber;

        public CyclopsDevice.CyclopsTypes CyclopsType {
            get { return mCyclopsType; }
            set { mCyclopsType = value; }
        }
        private CyclopsDevice.CyclopsTypes mCyclopsType;

        /// <summary>
        /// Stores the packet kind as the PacketCode enum, whose values are character codes.
        /// </summary>
        public PacketCode ByteCode { 
            get { return mByteCode; } 
            set { mByteCode = value; } 
        }
        private PacketCode mByteCode;

        public CyclopsDevice.TemperatureUnits TempUnits { 
            get { return mTempUnits; }
            set { mTempUnits = value; } 
        }
        private CyclopsDevice.TemperatureUnits mTempUnits;

        /// <summary>
        /// The property shares its name with the DataCode enum it holds.
        /// </summary>
        public DataCode DataCode { 
            get { return mDataCode; }
            set { mDataCode = value; } 
        }
        private DataCode mDataCode;
    }
}
