/*
 * Checks Observation on its own, with no server or connection behind it. Each test builds an
 * Observation straight from a METAR string. The tests check the parsed surface wind and the
 * normalised METAR text it writes back, which must parse again to the same text. They also check
 * that extension groups and winds aloft survive the full format but not the plain one. Bad or
 * empty input must come back from Parse as a message, and from the constructor as an exception.
 */
using GalveVio.Weather;
using Xunit;

namespace GalveVio.Tests;

/// <summary>METAR parsing and formatting with Observation alone.</summary>
public class ObservationTests
{
    /// <summary>
    /// Each row gives the input, the expected surface wind and the text MetarFormat.Metar should
    /// write. The expected text shows the normalisation: METAR after the station, AUTO dropped, and
    /// visibility in metres (2 1/2SM is 2.5 × 1609.344 ≈ 4023, M1/4SM is 0402, 10SM is 9999).
    /// Altimeters appear as Q groups, MPS winds in knots (5 m/s ≈ 9.7, written 10 kt), CAVOK as SKC
    /// and a zero cloud base as ///.
    /// </summary>
    [Theory]
    [InlineData("EDDF 121250Z 25012KT 220V280 9999 FEW035 BKN250 18/09 Q1015", 250, 12, null, "EDDF METAR 121250Z 25012KT 220V280 9999 FEW035 BKN250 18/09 Q1015")]
    [InlineData("KSFO 010056Z 23009G18KT 2 1/2SM -RA BR BKN008 OVC020 12/11 A3002", 230, 9, 18, "KSFO METAR 010056Z 23009G18KT 4023 -RA BR BKN008 OVC020 12/11 Q1016")]
    [InlineData("UUEE 121230Z 18005MPS 9999 -SHRA SCT020 M02/M05 Q0998", 180, 10, null, "UUEE METAR 121230Z 18010KT 9999 -SHRA SCT020 M02/M05 Q0998")]
    [InlineData("LFPG 121230Z VRB02KT 9999 FEW040 21/07 Q1016", null, 2, null, "LFPG METAR 121230Z VRB02KT 9999 FEW040 21/07 Q1016")]
    [InlineData("EGLL 121250Z AUTO 24015G28KT 200V270 4000 R27L/2600FT +RA BKN012 OVC025 14/13 Q0993", 240, 15, 28, "EGLL METAR 121250Z 24015G28KT 200V270 4000 R27L/2600FT +RA BKN012 OVC025 14/13 Q0993")]
    [InlineData("EDDF 121250Z 25012KT CAVOK 18/09 Q1025", 250, 12, null, "EDDF METAR 121250Z 25012KT SKC 18/09 Q1025")]
    [InlineData("KBVO 251353Z AUTO 25014KT 10SM FEW000 BKN035 01/M02 A3011", 250, 14, null, "KBVO METAR 251353Z 25014KT 9999 FEW/// BKN035 01/M02 Q1020")]
    [InlineData("KBOS 121254Z 05008KT M1/4SM FG OVC001 08/08 A2970", 50, 8, null, "KBOS METAR 121254Z 05008KT 0402 FG OVC001 08/08 Q1006")]
    public void A_metar_is_parsed_and_written_back(string metar, int? direction, int speedKts, int? gustKts, string written)
    {
        var observation = new Observation(metar, false);
        Assert.Equal((direction, speedKts, gustKts), (observation.SurfaceWind.Direction, observation.SurfaceWind.SpeedKts, observation.SurfaceWind.GustKts));
        Assert.Equal(written, observation.ToString(MetarFormat.Metar));
        // Parsing the written text again must give it back unchanged, so the Metar form is a fixed
        // point of parse-and-write.
        Assert.Equal(written, new Observation(written, false).ToString(MetarFormat.Metar));
    }

    [Fact]
    public void Extension_groups_and_winds_aloft_survive_the_full_format()
    {
        // &D0400 gives the surface wind a depth, and &A3000 makes the second wind group a wind
        // aloft at 3000. The part after @@@ adds one more wind aloft as direction, speed and
        // extension.
        var observation = new Observation("EDDF 121250Z 25012KT&D0400 27045KT&A3000 9999 FEW035 18/09 Q1015 @@@ 270 46 9000 275 30", false);
        Assert.Equal(400, observation.SurfaceWind.Depth);
        Assert.Equal(new (int?, int, int)[] { (270, 45, 3000), (270, 46, 9000) }, observation.WindsAlofts.Select(w => (w.Direction, w.SpeedKts, w.Extension)));
        var full = observation.ToString(MetarFormat.Full);
        Assert.Equal(full, new Observation(full, false).ToString(MetarFormat.Full));
        // The plain METAR form carries none of the & extension groups.
        Assert.DoesNotContain("&", observation.ToString(MetarFormat.Metar));
        // With the second argument true, the same D0400 reads back as 1312, which is 400 metres in
        // feet (400 × 3.28084 ≈ 1312).
        Assert.Equal(1312, new Observation("EDDF 121250Z 25012KT&D0400 9999 Q1015", true).SurfaceWind.Depth);
    }

    [Fact]
    public void Malformed_and_empty_metars_are_reported_and_patches_recognised()
    {
        Assert.Equal("Surface winds parse error (250KT)", new Observation().Parse("EDDF 121250Z 250KT 9999 Q1015"));
        // The constructor throws where Parse returns a message; Assert.Throws passes only for
        // exactly Exception, not a subclass.
        Assert.Throws<Exception>(() => new Observation("EDDF 121250Z 250KT 9999 Q1015", false));
        // Empty and blank strings both fail at the first expected group, the station.
        Assert.Equal("Station expected", new Observation().Parse(""));
        Assert.Equal("Station expected", new Observation().Parse("   "));

        var observation = new Observation("EGLL 121250Z 24005KT 0800 BCFG FEW002 12/11 Q1020", false);
        Assert.Equal(1020, observation.Altimeter.Millibar);
        // BCFG yields a single condition whose descriptor is Patches.
        Assert.Equal(Condition.DescriptorEnum.Patches, observation.Conditions.Single().Descriptor);
    }

    [Fact]
    public void Freezing_rain_is_embedded_in_the_lowest_layer_as_freezing_rain()
    {
        // OVC008 is the only layer, so it is index 0. It carries the -FZRA weather as its
        // precipitation type, and GetCondition turns that back into the Freezing descriptor.
        var layer = new Observation("EDDF 121250Z 25012KT 4000 -FZRA OVC008 M01/M02 Q1015", false).SkyConditions[0];
        Assert.Equal(SkyCondition.PrecipitationTypeEnum.Freezing_Rain, layer.PrecipitationType);
        Assert.Equal(Condition.DescriptorEnum.Freezing, layer.GetCondition().Descriptor);
    }
}
