using System;
using System.IO;

namespace JalvoRia.Xlsx
{
#pragma warning disable 1591 // disable warning CS1591 for XML comments not being generated
    public class SHAPEDATA
    {
        /// <summary>
        /// 図形種別
        /// </summary>
        public int shapeType;

        /// <summary>
        /// 画像の回転度
        /// </summary>
        public int angle;

        /// <summary>
        /// 黄色ﾎﾟｲﾝﾄ1
        /// </summary>
        public int yellowPoint1;

        /// <summary>
        /// 黄色ﾎﾟｲﾝﾄ2
        /// </summary>
        public int yellowPoint2;

        /// <summary>
        /// 線種
        /// </summary>
        public int lineDash;

        /// <summary>
        /// 線のスタイル
        /// </summary>
        public int lineStyle;

        /// <summary>
        /// 線の太さ
        /// </summary>
        public int lineWidth;

        /// <summary>
        /// 線の色
        /// </summary>
        public int lineColor;

        /// <summary>
        /// 矢印始点
        /// </summary>
        public int arrowStyleS;

        /// <summary>
        /// 矢印始点のサイズ
        /// </summary>
        public int arrowSizeS;

        /// <summary>
        /// 矢印終点
        /// </summary>
        public int arrowStyleE;

        /// <summary>
        /// 矢印終点のサイズ
        /// </summary>
        public int arrowSizeE;

        /// <summary>
        /// true:塗りつぶしなし
        /// </summary>
        public bool isNoFill;

        /// <summary>
        /// true:半透明にする
        /// </summary>
        public bool isHalfCls;

        /// <summary>
        /// 図形のシステムカラーインデックス(0～)
        /// </summary>
        public int fillColor;

        /// <summary>
        /// 図形の前景色(0～)
        /// </summary>
        public int foreColor;

        /// <summary>
        /// 図形の背景(0～)
        /// </summary>
        public int backColor;

        /// <summary>
        /// 塗り効果(0～)
        /// </summary>
        public int fillEffect;

        /// <summary>
        /// 模様(0:単色 1:グラデーション 2:質感 3:スクリーン 4:塗パターン)
        /// </summary>
        public int textureNo;

        /// <summary>
        /// 塗パターン(0～)
        /// </summary>
        public int patternNo;

        /// <summary>
        /// 質感のファイル名
        /// </summary>
        public string fileName;

        /// <summary>
        /// 色の変調方法(0～)
        /// </summary>
        public int colorType;

        /// <summary>
        /// 質感の変更方法(0～)
        /// </summary>
        public int fixedType;

        /// <summary>
        /// グラデーションのバリエーション(0～8)
        /// </summary>
        public int gradation;

        /// <summary>
        /// グラデーションのバリエーション2(0～68)
        /// </summary>
        public int variation;

        /// <summary>
        /// true:テキストボックス図形
        /// </summary>
        public bool isTextBox;

        /// <summary>
        /// テキストボックスの余白サイズ
        /// </summary>
        public System.Drawing.Rectangle textMargin;

        /// <summary>
        /// true:画像である
        /// </summary>
        public bool isImage;

        /// <summary>
        /// 画像の内容
        /// </summary>
        public byte[] image;

        /// <summary>
        /// true:メタファイル
        /// </summary>
        public bool bMetafile;

        /// <summary>
        /// true:左右反転
        /// </summary>
        public bool flipH;

        /// <summary>
        /// true:上下反転
        /// </summary>
        public bool flipV;

        /// <summary>
        /// 描画方法
        /// </summary>
        public int drawType;

        /// <summary>
        /// シートの回転に合わせて回転
        /// </summary>
        public bool fPrintsWithSheet;
    }

    public class SHAPEPOSITION
    {
        /// <summary>
        /// 始点座標
        /// </summary>
        public int sx;
        /// <summary>
        /// 始点座標 行からのオフセット
        /// </summary>
        public int sxh;
        /// <summary>
        /// 始点座標
        /// </summary>
        public int sy;
        /// <summary>
        /// 始点座標 列からのオフセット
        /// </summary>
        public int syv;
        /// <summary>
        /// 終点座標
        /// </summary>
        public int ex;
        /// <summary>
        /// 終点座標 行からのオフセット
        /// </summary>
        public int exh;
        /// <summary>
        /// 終点座標
        /// </summary>
        public int ey;
        /// <summary>
        /// 終点座標 列からのオフセット
        /// </summary>
        public int eyv;
    }
    public class TEXTBOXINFO
    {
        /// <summary>
        /// 位置
        /// </summary>
        public short alcV;
        /// <summary>
        /// 上下
        /// </summary>
        public short alcH;
        /// <summary>
        /// 表示方向
        /// </summary>
        public short rot;
        /// <summary>
        /// 行数
        /// </summary>
        public int row;
        /// <summary>
        /// 列数分の左右
        /// </summary>
        public int[] col;
    }
    public class TEXTBOXDATA
    {
        /// <summary>
        /// テキストボックスのセル内容
        /// </summary>
        public string text;
        /// <summary>
        /// テキストのフォント名
        /// </summary>
        public string fontName;

        /// <summary>
        /// テキストのフォントのサイズ
        /// </summary>
        public double fontPoint;

        /// <summary>
        /// テキストのフォントの色
        /// </summary>
        public int fontColor;

        /// <summary>
        /// テキストのフォントのスタイル(1:BOLD 2:ITALIC)
        /// </summary>
        public int fontStyle;

        /// <summary>
        /// テキストのフォントの下線(1:無地下線,2:二重下線)
        /// </summary>
        public int fontULine;
    }

    class InternalFileName
    {
        internal string fileName = "";
        private string path = "";
        private string name = "";

        public InternalFileName() { }
        public InternalFileName(string fullName)
        {
            SetFullName(fullName);
        }
        internal void SetFullName(string fullName)
        {
            fileName = fullName;
            SplitPath();
        }
        internal void SplitPath()
        {
            if (string.IsNullOrEmpty(fileName))
            {
                path = "";
                name = "";
                return;
            }
            name = System.IO.Path.GetFileName(fileName);
            path = fileName.Substring(0, fileName.LastIndexOf(name));
        }
        internal string GetRelationsipsFileName()
        {
            return string.Format("{0}_rels/{1}.rels", path, name);
        }
        internal string ReNewFileName(string newName)//新しい名前が返される
        {
            if (string.IsNullOrEmpty(newName))
            {
                path = "";
                name = "";
                return null;
            }

            string tmpDir = System.IO.Path.GetDirectoryName(newName);
            tmpDir = string.IsNullOrEmpty(tmpDir) ? "" : tmpDir + "/";
            string tmpFileName = System.IO.Path.GetFileName(newName);
            if (string.Compare(newName, 0, "../", 0, 3) == 0)
            {
                int dirLen = path.Length;
                if (dirLen > 1)
                {
                    char[] chary = path.ToCharArray();
                    for (int i = dirLen - 2; i > 0; i--)
                    {
                        if (chary[i] == '/')
                        {
                            path = path.Substring(0, i + 1) + tmpDir.Substring(3);
                            break;
                        }
                    }
                    name = tmpFileName;
                    fileName = path + name;
                    return fileName;
                }
                else
                    return null;
            }

            path = path + tmpDir;
            name = tmpFileName;
            fileName = path + name;
            return fileName;
        }

    }
#pragma warning restore 1591
}
