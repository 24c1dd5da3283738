using System;

namespace LandXmlInEx.Builder;

/// <summary>
/// SuperElevationの構造体
/// </summary>
public struct SuperElevationItem
{
    //Grp：片勾配設定ごとにふるためにここの値を見る
    public string Grp;
    //Station：起終点甲でどこなのか見る
    public string Station;
    //Desc：値の大小関係でその地点の片勾配の増減の種類
    public string Desc;
    //左右の横断勾配
    //「左オリ　右プラ」の時と「左プラ　右オリ」の時があるので注意
    public Double LeftOutsideSlode;
    /// <summary>
    /// Which side carries the rotated slope and which the plus slope differs between records, so
    /// read both values together rather than assuming a side.
    /// </summary>
    public Double RightOutsideSlode;
}
