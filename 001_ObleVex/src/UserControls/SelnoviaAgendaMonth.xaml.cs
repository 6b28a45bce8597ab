/*
 * Draws a one-month calendar in a grid: row 0 holds seven weekday abbreviations from Monday to
 * Sunday, and the rows below hold the day numbers week by week. Year, month and font size are
 * plain settings that take effect only when Recalcular is called. Each call clears the grid,
 * redraws it and sets the month label from localized resources.
 */
using System;
using System.ComponentModel;
using ObleVex.Forms.Resx;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace ObleVex.UserControls
{
    [DesignTimeVisible(false)]
    public partial class SelnoviaAgendaMonth : ContentView
    {
        /// <summary>
        /// Both start at 0, which is not a valid month. A month from 1 to 12 and a valid year must
        /// be set before Recalcular, or the DateTime constructor throws.
        /// </summary>
        private int _year = 0, _month = 0;
        /// <summary>
        /// Applies only to the day-number labels, not to the weekday header.
        /// </summary>
        private double _fontsize = 8;

        public SelnoviaAgendaMonth()
        {
            InitializeComponent();
        }

        public string SelnoviaP_MonthName { get { return lblMesName.Text; } set { lblMesName.Text = value; } }
        public int SelnoviaP_Year { get { return _year; } set { _year = value; } }
        public int SelnoviaP_Month { get { return _month; } set { _month = value; } }
        public double SelnoviaFont_size { get { return _fontsize; } set { _fontsize = value; } }


        public void Recalcular()
        {
            _drawGridBase();
        }

        private void _drawGridBase()
        {
            oGrid.Children.Clear();
            // 1 January 2018 was a Monday, so adding 0 to 6 days gives Monday to Sunday,
            // abbreviated in the current culture.
            var iFDOW = new DateTime(2018, 1, 1);
            for (int i = 0; i < 7; i++)
            {
                var lblDOW = new Label() { Text = iFDOW.AddDays(i).ToString("ddd") };
                oGrid.Children.Add(lblDOW, i, 0);
            }

            // iFD is the running date and moves forward with each placed day, while iFDMonth stays
            // on day 1.
            var iFD = new DateTime(_year, _month, 1);
            var iFDMonth = new DateTime(_year, _month, 1);
            // Column of day 1 in the header's Monday-first order: Monday 0 to Sunday 6.
            int iFirstColumn = ((int)iFDMonth.DayOfWeek + 6) % 7;
            string s_month = string.Empty;

            // Only 1 to 12 can reach here, because the DateTime constructor rejects any other
            // month.
            switch (iFDMonth.Month)
            {
                
                    case 1: s_month = AppResources.MesEne; break;
                case 2: s_month = AppResources.MesFeb; break;
                case 3: s_month = AppResources.MesMar; break;
                case 4: s_month = AppResources.MesAbr; break;
                case 5: s_month =  AppResources.MesMay; break;
                case 6: s_month = AppResources.MesJun; break;
                case 7: s_month = AppResources.MesJul; break;
                case 8: s_month = AppResources.MesAgo; break;
                case 9: s_month = AppResources.MesSept; break;
                case 10: s_month = AppResources.MesOct; break;
                case 11: s_month = AppResources.MesNov; break;
                case 12: s_month = AppResources.MesDic; break;
            }


            this.SelnoviaP_MonthName = s_month;


            // Rows start at 1 because the header takes row 0. For example, if day 1 is a
            // Wednesday, iFirstColumn is (3+6)%7 = 2, so columns 0 and 1 of row 1 stay empty and
            // day 1 goes in column 2.
            for (int i = 1; i <= 7; i++)
            {
                for (int j = 0; j < 7; j++)
                {
                    // Days are placed from iFirstColumn on; the date advances only with a day placed.
                    if (j >= iFirstColumn)
                    {
                        var lbl = new Label() { Text = iFD.Day.ToString() };
                        lbl.FontSize = _fontsize;

                        oGrid.Children.Add(lbl, j, i);

                        iFD = iFD.AddDays(1);
                    }

                    // Checked after every column, so the inner loop stops right after the month's
                    // last day. The check after the row then ends the outer loop too.
                    if (iFD.Month != _month)
                        break;
                }

                // After the first row, placement starts at column 0.
                iFirstColumn = 0;
                if (iFD.Month != _month)
                    break;
            }
        }

    }
}
