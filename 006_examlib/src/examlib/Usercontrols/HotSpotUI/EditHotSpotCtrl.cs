using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using examlib;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using ClientExam;
using System.Drawing.Drawing2D;

namespace examlib.UserControls.HotSpotUI
{
    public class EditHotSpotCtrl : HotSpotCtrl, IEditMode
    {
        bool parentsizechangedHandlerAdded = false;
        public EditHotSpotCtrl() : base()
        {
        }
        
        private void Parent_SizeChanged(object sender, System.EventArgs e)
        {
            this.Size = new System.Drawing.Size(this.Parent.ClientRectangle.Width - 16, this.Parent.ClientRectangle.Height - 16);
        }
       
        public override void showPanelForBackground()
        {
            Display();
        }

        protected override void DisplayControl()
        {
            Size size1 = this._answer.MinSize;
            displayScale = 1.0;
            this.MinimumSize = size1;
            this.Size = this.MinimumSize;
            this.BackColor = this._answer.BackColor;
            this.backPanel.BackColor = this.BackColor;
            this.Font = examlib.Usercontrols.DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            this.backPanel.Font = this.Font;
            this.backPanel.Invalidate();
            this.backPanel.BackgroundImage = this.BackgroundImage;
            this.BackgroundImage = null;
            this.backPanel.BackgroundImageLayout = ImageLayout.None;
            if (this.Parent != null)
            {
                this.Size = new System.Drawing.Size(this.Parent.ClientRectangle.Width - 16, this.Parent.ClientRectangle.Height - 16);

                if (!parentsizechangedHandlerAdded)
                {
                    this.Parent.SizeChanged += new System.EventHandler(Parent_SizeChanged);
                    parentsizechangedHandlerAdded = true;
                }
            }
            else
            {
                if (this.Width < StaticValues.minSize.Width)
                {
                    this.Size = new System.Drawing.Size(StaticValues.minSize.Width, this.Height);
                }
                if (this.Height < StaticValues.minSize.Height)
                {
                    this.Size = new System.Drawing.Size(this.Width, StaticValues.minSize.Height);
                }
            }
            OnLayoutAnswerControl(new object(), System.EventArgs.Empty);
        }
        #region drawing

        private void backgroundPanel_Paint(object sender, PaintEventArgs e)
        {
            using (Pen newPen = new Pen(Color.Black))
            {
                e.Graphics.DrawRectangle(newPen, new Rectangle(0, 0, this.Width - 1, this.Height - 1));
            }

            for (int index = 0; index < _answer.AnswerCount; ++index)
            {
                ItemArea itemarea = _answer.getAnswer(index);
                if (itemarea.selectArea == null || itemarea.selectArea.Length == 0 || itemarea.DrawColor == Color.Transparent)
                {
                    continue;
                }
                switch (_answer.hotSpotMode)
                {
                    case HotspotDrawMode.OutLine:
                        using (Pen drawPen = new Pen(itemarea.DrawColor))
                        {
                            e.Graphics.DrawPolygon(drawPen, itemarea.selectArea);
                        }
                        break;
                    case HotspotDrawMode.Filled:
                        using (Brush fill = new SolidBrush(itemarea.DrawColor))
                        {
                            e.Graphics.FillPolygon(fill, itemarea.selectArea);
                            
                        }
                        break;
                }
                if (recordCorrectAnswers && _answer.CorrectAnswersContains(index))
                {
                    using (Pen drawPen = new Pen(Theme.HotSpotCorrectCol1, 4))
                    {
                        e.Graphics.DrawPolygon(drawPen, itemarea.selectArea);
                    }
                    using (Pen drawPen = new Pen(Theme.HotSpotCorrectCol2, 4))
                    {
                        drawPen.DashPattern = new float[] { 4.0F, 3.0F };
                        e.Graphics.DrawPolygon(drawPen, itemarea.selectArea);
                    }
                }
            }

            if (CurPathPoints != null && _shapeMode && CurPathPoints.Count > 0)
            {
                using (Pen drawPen = new Pen(new SolidBrush(_shapeSelectColor), 2.0F))
                {
                    PointF[] points = CurPathPoints.ToArray();
                    if (points.Length > 2)
                    {
                        e.Graphics.DrawPolygon(drawPen, points);
                    }
                    else if (points.Length == 2)
                    {
                        e.Graphics.DrawLine(drawPen, points[0], points[1]);
                    }
                    else
                    {
                        e.Graphics.DrawPolygon(drawPen, new PointF[] {
                                    new PointF(points[0].X, points[0].Y),
                                    new PointF(points[0].X - 10, points[0].Y - 10),
                                    new PointF(points[0].X, points[0].Y),
                                    new PointF(points[0].X + 10, points[0].Y - 10),
                                    new PointF(points[0].X, points[0].Y),
                                    new PointF(points[0].X + 10, points[0].Y + 10),
                                    new PointF(points[0].X, points[0].Y),
                                    new PointF(points[0].X - 10, points[0].Y + 10)
                                     });
                    }
                }
            }
        }
        private bool _shapeMode = false;
        private Color _shapeSelectColor = Color.Black;
        private int _shapeIndex = -1;
        bool recordCorrectAnswers = false;
        List<PointF> CurPathPoints = new List<PointF>();

        public void StartShape(Color c, int iShapeIndex)
        {
            _shapeMode = true;
            _shapeSelectColor = c;
            _shapeIndex = iShapeIndex;
        }
        public void EndShape(int iShapeIndex)
        {
            if (CurPathPoints.Count > 2)
            {
                _answer.getAnswer(iShapeIndex).selectArea = CurPathPoints.ToArray();
                _answer.getAnswer(iShapeIndex).DrawColor = this._shapeSelectColor;
            }
            _shapeMode = false;
            CurPathPoints = new List<PointF>();
            _shapeIndex = -1;
            ItemUpdate();
            return;
        }

        protected override void backgroundPanel_Click(object sender, MouseEventArgs e)
        {
            if (_shapeIndex != -1)
            {
                // add the mouse click position to the path of points for the current shape
                Point pt = this.PointToClient(Control.MousePosition);
                if (CurPathPoints.Count == 0 || CurPathPoints[CurPathPoints.Count - 1] != pt)
                {
                    CurPathPoints.Add(pt);
                }
                backPanel.Invalidate();
            }
            else if (recordCorrectAnswers)
            {
                PointF pt = new PointF(e.X, e.Y);
                for (int indx = 0; indx < _answer.AnswerCount; ++indx )
                {
                    ItemArea selArea = _answer.getAnswer(indx);
                    if (selArea == null)
                        continue;
                    using (GraphicsPath path1 = new GraphicsPath())
                    {
                        if (selArea.selectArea != null && selArea.selectArea.Length > 0)
                            path1.AddPolygon(selArea.selectArea);

                        using (Region selAreaRegion = new Region(path1))
                        {
                            if (selAreaRegion.IsVisible(pt))
                            {
                                if (_answer.CorrectAnswersContains(indx))
                                {
                                    _answer.removeCorrectAnswer(indx);
                                    _answer.updateMeInStore();
                                    backPanel.Invalidate();
                                }
                                else if (_answer.MaxToSelect == 0 || _answer.correctCount < _answer.MaxToSelect)
                                {
                                    _answer.addCorrectAnswer(indx);
                                    _answer.updateMeInStore();
                                    backPanel.Invalidate();
                                }
                            }
                        }
                    }
                }
            }
        }

        public void selectCorrectAnswers(bool turnOn)
        {
            recordCorrectAnswers = turnOn;
            backPanel.Invalidate();
        }

        protected override void AddPaintHandler()
        {
            backPanel.Paint += new System.Windows.Forms.PaintEventHandler(backgroundPanel_Paint);
        }
        #endregion
        ClientExam.QuestionWizard.SuperEditPanel[] IEditMode.GetEditPanels()
        {
            ClientExam.QuestionWizard.HotSpotEditPanels.EditPanelHotSpotFinal epHotSPotFinal = new ClientExam.QuestionWizard.HotSpotEditPanels.EditPanelHotSpotFinal();
            epHotSPotFinal.init(_answer, this);
            return new ClientExam.QuestionWizard.SuperEditPanel[] { new ClientExam.QuestionWizard.EditPanelGenericBackImg(_answer, this),
                                                         new ClientExam.QuestionWizard.HotSpotEditPanels.EditPanelHotSpots(_answer, this),
                                                         epHotSPotFinal };
        }

        private void ItemUpdate()
        {
            _question.updateMeInStore();
        }
    }
    
    public class MyPanel : System.Windows.Forms.Panel
    {
        public MyPanel()
            : base()
        {
            this.DoubleBuffered = true; 
        }
        protected override Point ScrollToControl(Control activeControl)
        {
            return this.DisplayRectangle.Location;
        }

    }
}
